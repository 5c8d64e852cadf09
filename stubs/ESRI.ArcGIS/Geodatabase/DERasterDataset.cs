// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DERasterDataset: a raster data element, keeping its name, catalog path , extent and spatial reference.
namespace ESRI.ArcGIS.Geodatabase
{
    [System.Runtime.InteropServices.ProgId("esriGeoDatabase.DERasterDataset")]
    public class DERasterDataset : IDERasterDataset
    {
        public string Name { get; set; }
        public string CatalogPath { get; set; }
        public string GetPath() { return CatalogPath; }

        public ESRI.ArcGIS.Geometry.IEnvelope Extent { get; set; }
        public ESRI.ArcGIS.Geometry.ISpatialReference SpatialReference { get; set; }
    }
}
