// Stand-in for the host's geoprocessing tool CreateTable (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>CreateTable (out_path, out_name): a new empty table; a dBASE table of a plain folder gets the one
        /// field Field1 (a dBASE file holds at least one), a geodatabase table its object ID alone.</summary>
        private IGeoProcessorResult ToolCreateTable(string name, IVariantArray values)
        {
            string outName;
            var ws = OutputWorkspace(name, values, 0, out outName, true);
            var fields = new Fields();
            if (!((Workspace)ws).IsGdb) fields.AddField(new Field { Name = "Field1", Type = esriFieldType.esriFieldTypeInteger, Length = 9 });
            ws.CreateTable(outName, fields, null, null, "");
            return Done(name);
        }
    }
}
