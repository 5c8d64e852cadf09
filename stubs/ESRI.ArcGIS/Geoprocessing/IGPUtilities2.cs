// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.IGPUtilities2.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPUtilities2 : IGPUtilities
    {
        /// <summary>Starts an edit session (and operation) on the workspace of the class, as a tool does before it writes.</summary>
        void SetupEditSession(IClass inputClass);
        /// <summary>Ends the edit session opened by SetupEditSession, saving (abortEdits false) or discarding the edits.</summary>
        void CleanupEditSession(bool abortEdits = false);
        void StartEditOperation(IWorkspace workspace, bool withUndoRedo);
        void StopEditOperation(IWorkspace workspace, string operationName);
        ITable OpenTableFromString(string catalogPath);
        IDataset OpenDatasetFromLocation(string catalogPath);
        object OpenFromString(string catalogPath);
        object Workspace { get; }
        void DecodeTableView(object value, out ITable table, out IQueryFilter queryFilter);
        bool InApplication { get; }
        bool CanAddToMap { get; }
        IGPValue UnpackGPValue(object parameter);
        void PackGPValue(IGPValue value, IGPParameter parameter);
        IGPValue CreateParameterValue(string text, IGPDataType dataType, esriGPParameterDirection direction);
        IGPMessages InternalValidate(ESRI.ArcGIS.esriSystem.IArray paramInfo, ESRI.ArcGIS.esriSystem.IArray paramValues, bool updateValues, bool allowDerived, IGPEnvironmentManager envMgr);
        IDataElement CreateDataElement(string catalogPath, IGPDataType dataType, string workspace);
        IDETable DecodeDETable(IGPValue value);
        void DecodeFeatureLayer(IGPValue value, out IFeatureClass featureClass, out IQueryFilter queryFilter);
        ESRI.ArcGIS.Carto.ILayer DecodeLayer(IGPValue value);
        void DecodeRasterLayer(IGPValue value, out object rasterDataset);
        void AddToMap(IGPValue value, string name, bool isTemp = false, object mapLayer = null);
        bool Exists(IGPValue value);
        IField FindField(IGPValue value, string fieldName);
        ESRI.ArcGIS.Carto.ILayer FindMapLayer(string name);
        ITable FindMapTable(string name);
        ESRI.ArcGIS.Carto.IEnumLayer GetMapLayers();
        IDataset OpenDataset(IGPValue value);
        /// <summary>Deletes the dataset the value (or a catalog path) names.</summary>
        void Delete(object value);
        /// <summary>The raster the value names (a map layer's raster or the dataset of the path).</summary>
        IRaster DecodeRaster(IGPValue value);
        ESRI.ArcGIS.Carto.IGeoFeatureLayer OpenFeatureLayerFromString(string catalogPath);
        ESRI.ArcGIS.Carto.IRasterLayer OpenRasterLayerFromString(string catalogPath);
    }
}
