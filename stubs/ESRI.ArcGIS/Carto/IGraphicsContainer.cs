// Stand-in for the host's ESRI.ArcGIS.Carto.IGraphicsContainer: the ordered elements of a page or map, read one by one.
namespace ESRI.ArcGIS.Carto
{
    public interface IGraphicsContainer
    {
        void Reset();
        IElement Next();
        void AddElement(IElement element, int zorder);
        void DeleteElement(IElement element);
        void SendToBack(IEnumElement elements);
        void DeleteAllElements();
        /// <summary>The frame element showing the given object (a map's MapFrame), or null.</summary>
        object FindFrame(object frameObject);
    }
}
