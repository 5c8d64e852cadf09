// Stand-in for the host's geoprocessing tool DeleteRows (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>DeleteRows (in_rows): deletes the rows of a table or view as DeleteFeatures deletes features.</summary>
        private IGeoProcessorResult ToolDeleteRows(string name, IVariantArray values) { return ToolDeleteFeatures(name, values); }
    }
}
