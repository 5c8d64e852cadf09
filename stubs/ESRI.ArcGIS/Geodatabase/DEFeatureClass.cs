// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DEFeatureClass: a feature class data element, keeping its name, catalog path , extent and spatial reference and fields.
namespace ESRI.ArcGIS.Geodatabase
{
    [System.Runtime.InteropServices.ProgId("esriGeoDatabase.DEFeatureClass")]
    public class DEFeatureClass : IDEFeatureClass
    {
        public string Name { get; set; }
        public string CatalogPath { get; set; }
        public string GetPath() { return CatalogPath; }
        public IFields Fields { get; set; }
        public ESRI.ArcGIS.Geometry.IEnvelope Extent { get; set; }
        public ESRI.ArcGIS.Geometry.ISpatialReference SpatialReference { get; set; }
    }
}
