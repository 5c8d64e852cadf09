// Stand-in for the host's type ESRI.ArcGIS.Display.IStyleGallery.
namespace ESRI.ArcGIS.Display
{
    public interface IStyleGallery
    {
        /// <summary>The items of a class ("Color Ramps", "Fill Symbols"...), of one style file and category where given.</summary>
        IEnumStyleGalleryItem Items(string className, string styleSet, string category);
        void AddItem(IStyleGalleryItem item);
    }
}
