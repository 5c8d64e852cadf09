// Stand-in for the host's ESRI.ArcGIS.Carto.IEnumElement: a list of elements read one by one.
namespace ESRI.ArcGIS.Carto
{
    public interface IEnumElement
    {
        void Reset();
        IElement Next();
    }
}
