// Stand-in for the host's ESRI.ArcGIS.Catalog.IEnumGxObject: a list of catalog entries.
namespace ESRI.ArcGIS.Catalog
{
    public interface IEnumGxObject
    {
        IGxObject Next();
        void Reset();
    }
}
