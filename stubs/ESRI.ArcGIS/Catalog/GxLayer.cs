// Stand-in for the host's type ESRI.ArcGIS.Catalog.GxLayer: a layer file named by its path. Layer files are not
// read here, so its Layer is the one a caller set (Nothing otherwise).
namespace ESRI.ArcGIS.Catalog
{
    [System.Runtime.InteropServices.ProgId("esriCatalog.GxLayer")]
    [System.Runtime.InteropServices.Guid("BDBBB40F-D0B2-11D1-AED9-080009EC734B")]
    public class GxLayer : IGxLayer, IGxFile
    {
        public string Path { get; set; } = "";
        public ESRI.ArcGIS.Carto.ILayer Layer { get; set; }
    }
}
