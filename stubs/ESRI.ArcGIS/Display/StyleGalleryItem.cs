// Stand-in for the host's type ESRI.ArcGIS.Display.StyleGalleryItem: a named style item (symbol, colour ramp...).
namespace ESRI.ArcGIS.Display
{
    [System.Runtime.InteropServices.ProgId("esriDisplay.StyleGalleryItem")]
    public class StyleGalleryItem : IStyleGalleryItem
    {
        public string Name { get; set; } = "";
        public string Category { get; set; } = "";
        public object Item { get; set; }
    }
}
