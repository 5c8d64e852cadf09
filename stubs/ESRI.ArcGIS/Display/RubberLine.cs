// Stand-in for the host's ESRI.ArcGIS.Display.RubberLine: tracks a polyline the user clicks on the display. The stand-in
// has no interactive tracking: TrackNew hands out the next line of Pending (what the user draws next, given by the
// start program or a test), and Nothing, as when the user cancels, when none is pending.
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Display
{
    [ProgId("esriDisplay.RubberLine")]
    public class RubberLine : IRubberBand
    {
        public static readonly Queue<IPolyline> Pending = new Queue<IPolyline>();

        public IGeometry TrackNew(IScreenDisplay screenDisplay, ISymbol symbol)
        {
            lock (Pending) { return Pending.Count > 0 ? (IGeometry)Pending.Dequeue() : null; }
        }
    }
}
