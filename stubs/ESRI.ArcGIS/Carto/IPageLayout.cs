// Stand-in for the host's ESRI.ArcGIS.Carto.IPageLayout: the page of a map document (its graphics and view come through other interfaces).
namespace ESRI.ArcGIS.Carto
{
    public interface IPageLayout
    {
    }
}
