// Stand-in for the host's type ESRI.ArcGIS.Display.IEnumStyleGalleryItem.
namespace ESRI.ArcGIS.Display
{
    public interface IEnumStyleGalleryItem
    {
        IStyleGalleryItem Next();
        void Reset();
    }
}
