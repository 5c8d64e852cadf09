// Stand-in for the host's type ESRI.ArcGIS.Display.IStyleGalleryItem.
namespace ESRI.ArcGIS.Display
{
    public interface IStyleGalleryItem
    {
        string Name { get; set; }
        string Category { get; set; }
        object Item { get; set; }
    }
}
