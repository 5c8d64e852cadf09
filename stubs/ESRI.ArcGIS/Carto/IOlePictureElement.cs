// Stand-in for the host's ESRI.ArcGIS.Carto.IOlePictureElement: an element that takes a loaded picture.
namespace ESRI.ArcGIS.Carto
{
    public interface IOlePictureElement
    {
        void ImportPicture(object picture);
    }
}
