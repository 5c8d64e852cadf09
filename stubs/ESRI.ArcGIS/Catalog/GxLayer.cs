// Stand-in for the host's type ESRI.ArcGIS.Catalog.GxLayer: a layer file named by its path. Its Layer is the one a
// caller set, else the one its layer file gives (GxLayer.LayerFile.cs).
namespace ESRI.ArcGIS.Catalog
{
    [System.Runtime.InteropServices.ProgId("esriCatalog.GxLayer")]
    [System.Runtime.InteropServices.Guid("BDBBB40F-D0B2-11D1-AED9-080009EC734B")]
    public partial class GxLayer : IGxLayer, IGxFile
    {
        public string Path { get; set; } = "";
    }
}
