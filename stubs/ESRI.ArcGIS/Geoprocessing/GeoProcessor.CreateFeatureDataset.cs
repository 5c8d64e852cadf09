// Stand-in for the host's geoprocessing tool CreateFeatureDataset (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>CreateFeatureDataset (out_dataset_path, out_name, spatial_reference): a new empty feature dataset of
        /// that spatial reference in the workspace; one already there is made again where outputs may be overwritten.</summary>
        private IGeoProcessorResult ToolCreateFeatureDataset(string name, IVariantArray values)
        {
            string folder = Text(values, 0).Replace('\\', '/').TrimEnd('/');
            string outName = Workspace.Clean(Text(values, 1));
            IFeatureWorkspace ws;
            try { ws = (IFeatureWorkspace)WorkspaceFactoryBase.FromProgID(null, folder).OpenFromFile(folder, 0); }
            catch (System.Runtime.InteropServices.COMException) { throw Failure(name, "The output location " + folder + " does not exist."); }
            if (outName.Length == 0) throw Failure(name, "No output name is given.");
            if (((IWorkspace2)ws).get_NameExists(esriDatasetType.esriDTFeatureDataset, outName))
            {
                if (!OverwriteOutput) throw Failure(name, "The feature dataset " + outName + " already exists.");
                ws.OpenFeatureDataset(outName).Delete();
            }
            ws.CreateFeatureDataset(outName, values.Count > 2 ? values.Element(2) as ESRI.ArcGIS.Geometry.ISpatialReference : null);
            return Done(name);
        }
    }
}
