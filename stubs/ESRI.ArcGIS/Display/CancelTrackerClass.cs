// Stand-in for the host's type ESRI.ArcGIS.Display.CancelTrackerClass.
namespace ESRI.ArcGIS.Display
{
    public class CancelTrackerClass : CancelTracker { }
}
