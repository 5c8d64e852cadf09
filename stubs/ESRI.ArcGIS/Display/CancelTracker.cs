// Stand-in for the host's type ESRI.ArcGIS.Display.CancelTracker.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Display
{
    [System.Runtime.InteropServices.ProgId("esriDisplay.CancelTracker")]
    public class CancelTracker : ITrackCancel
    {
        // Says go on until Cancel is called; Reset clears that.
        private bool cancelled;
        public bool Continue() { return !cancelled; }
        public void Cancel() { cancelled = true; }
        public void Reset() { cancelled = false; }
    }
}
