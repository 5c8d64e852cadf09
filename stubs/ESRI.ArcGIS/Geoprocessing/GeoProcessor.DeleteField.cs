// Stand-in for the host's geoprocessing tool DeleteField (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>DeleteField (in_table, drop_field: names ";"-separated): the fields taken from the table of a path,
        /// view or layer; a name the table lacks is an error.</summary>
        private IGeoProcessorResult ToolDeleteField(string name, IVariantArray values)
        {
            var table = InputTable(name, values, 0);
            foreach (var n in Text(values, 1).Split(';'))
            {
                if (n.Trim().Length == 0) continue;
                int i = table.FindField(n.Trim());
                if (i < 0) throw Failure(name, "The field " + n.Trim() + " does not exist.");
                table.DeleteField(table.Fields.Field(i));
            }
            return Done(name);
        }
    }
}
