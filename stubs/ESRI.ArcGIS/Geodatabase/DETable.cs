// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DETable: a table data element, keeping its name, catalog path and fields.
namespace ESRI.ArcGIS.Geodatabase
{
    [System.Runtime.InteropServices.ProgId("esriGeoDatabase.DETable")]
    public class DETable : IDETable
    {
        public string Name { get; set; }
        public string CatalogPath { get; set; }
        public string GetPath() { return CatalogPath; }
        public IFields Fields { get; set; }


    }
}
