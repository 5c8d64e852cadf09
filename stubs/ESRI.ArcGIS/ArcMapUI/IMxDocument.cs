// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.IMxDocument: the map document with its focus map.
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.ArcMapUI
{
    public interface IMxDocument
    {
        IMap FocusMap { get; set; }
        double SearchTolerance { get; set; }
        IActiveView ActiveView { get; set; }
        IPageLayout PageLayout { get; set; }
        void UpdateContents();
        IMaps Maps { get; }
        IContentsView CurrentContentsView { get; set; }
        IContentsView ContentsView(int index);
    }
}
