// Stand-in for the host's ESRI.ArcGIS.Display.esriScreenCache.
namespace ESRI.ArcGIS.Display
{
    public enum esriScreenCache
    {
        esriScreenRecording = -3,
        esriAllScreenCaches = -2,
        esriNoScreenCache = -1
    }
}
