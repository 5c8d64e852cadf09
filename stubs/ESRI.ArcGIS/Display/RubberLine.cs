// Stand-in for the host's ESRI.ArcGIS.Display.RubberLine: tracks a polyline the user clicks on the display. TrackNew hands
// out the next line of Pending (what the user draws next, given by a test), else the line Track follows on the start
// program's map area (set by it), and Nothing, as when the user cancels, when there is neither.
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Display
{
    [ProgId("esriDisplay.RubberLine")]
    public class RubberLine : IRubberBand
    {
        public static readonly Queue<IPolyline> Pending = new Queue<IPolyline>();
        /// <summary>The start program's tracking of the user's clicks on its map area (Nothing when it has none).</summary>
        public static System.Func<IScreenDisplay, IPolyline> Track;

        public IGeometry TrackNew(IScreenDisplay screenDisplay, ISymbol symbol)
        {
            lock (Pending) { if (Pending.Count > 0) return Pending.Dequeue(); }
            return Track == null ? null : Track(screenDisplay);
        }
    }
}
