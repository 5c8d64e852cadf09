// Stand-in for the host's ESRI.ArcGIS.Carto.IActiveView: the view that shows the map (nothing is drawn here).
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    public interface IActiveView
    {
        IMap FocusMap { get; set; }
        IEnvelope Extent { get; set; }
        void Refresh();
        void Activate(int hWnd);
        ESRI.ArcGIS.esriSystem.tagRECT ExportFrame { get; }
        void Output(int hDC, int dpi, ref ESRI.ArcGIS.esriSystem.tagRECT pixelBounds, IEnvelope visibleBounds, object trackCancel);
        void PartialRefresh(esriViewDrawPhase phase, object data, IEnvelope envelope);
        ESRI.ArcGIS.Display.IScreenDisplay ScreenDisplay { get; }
        IGraphicsContainer GraphicsContainer { get; }
    }
}
