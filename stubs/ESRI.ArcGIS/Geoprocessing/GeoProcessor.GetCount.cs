// Stand-in for the host's geoprocessing tool GetCount (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>GetCount (in_rows): the rows of a table, view or layer (its selection where there is one), as the
        /// result's output 0.</summary>
        private IGeoProcessorResult ToolGetCount(string name, IVariantArray values)
        {
            var input = InputTable(name, values, 0);
            var cursor = input is ESRI.ArcGIS.Carto.IFeatureLayer layer ? (ICursor)layer.Search(null, false) : input.Search(null, false);
            int count = 0;
            while (cursor.NextRow() != null) count++;
            var messages = new GPMessages();
            messages.AddMessage("Row Count = " + count);
            messages.AddMessage("Succeeded (" + name + ").");
            returnMessages = messages;
            return new GeoProcessorResult(messages, new GPString { Value = count.ToString() });
        }
    }
}
