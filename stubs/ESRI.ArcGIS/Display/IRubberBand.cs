// Stand-in for the host's ESRI.ArcGIS.Display.IRubberBand: tracks a new shape the user draws on a display.
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Display
{
    public interface IRubberBand
    {
        IGeometry TrackNew(IScreenDisplay screenDisplay, ISymbol symbol);
    }
}
