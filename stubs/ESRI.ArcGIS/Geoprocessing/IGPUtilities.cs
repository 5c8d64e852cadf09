// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.IGPUtilities.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    /// <summary>
    /// This stub declares only some of the host interface's members; ReleaseInternals and
    /// MakeGPValueFromObject, for instance, are absent.
    /// </summary>
    public interface IGPUtilities
    {
        IFeatureClass OpenFeatureClassFromString(string catalogPath);
        IRasterDataset OpenRasterDatasetFromString(string catalogPath);
        ITable OpenTableFromString(string catalogPath);
        IDataset OpenDatasetFromLocation(string catalogPath);
        void DecodeFeatureLayer(IGPValue value, out IFeatureClass featureClass, out IQueryFilter queryFilter);
        IDataset OpenDataset(IGPValue value);
        IDataElement MakeDataElementFromNameObject(ESRI.ArcGIS.esriSystem.IName nameObject);
        IGPValue UnpackGPValue(object parameter);
        void PackGPValue(IGPValue value, IGPParameter parameter);
        IGPValue CreateParameterValue(string text, IGPDataType dataType, esriGPParameterDirection direction);
        void AddToMap(IGPValue value, string name, bool isTemp = false, object mapLayer = null);
        bool CanAddToMap { get; }
        IGPMessages InternalValidate(ESRI.ArcGIS.esriSystem.IArray paramInfo, ESRI.ArcGIS.esriSystem.IArray paramValues, bool updateValues, bool allowDerived, IGPEnvironmentManager envMgr);
    }
}
