// Stand-in for the host's ESRI.ArcGIS.Carto.TrackCancel: a cancel tracker that goes on until Cancel is called.
namespace ESRI.ArcGIS.Carto
{
    public class TrackCancel : ESRI.ArcGIS.esriSystem.ITrackCancel
    {
        private bool _cancelled;
        public bool Continue() { return !_cancelled; }
        public void Cancel() { _cancelled = true; }
        public void Reset() { _cancelled = false; }
    }
}
