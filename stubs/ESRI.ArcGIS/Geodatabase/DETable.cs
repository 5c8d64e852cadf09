// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DETable: a table data element, keeping its name, catalog path and fields.
namespace ESRI.ArcGIS.Geodatabase
{
    [System.Runtime.InteropServices.ProgId("esriGeoDatabase.DETable")]
    public class DETable : IDETable
    {
        public string Name { get; set; }
        public string CatalogPath { get; set; }
        /// <summary>The element's container: its catalog path without the last part.</summary>
        public string GetPath() { var p = CatalogPath ?? ""; int i = System.Math.Max(p.LastIndexOf('\\'), p.LastIndexOf('/')); return i < 0 ? "" : p.Substring(0, i); }
        public IFields Fields { get; set; }


    }
}
