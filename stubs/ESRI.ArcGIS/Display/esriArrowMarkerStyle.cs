// Stand-in for the host's type ESRI.ArcGIS.Display.esriArrowMarkerStyle.
namespace ESRI.ArcGIS.Display
{
    public enum esriArrowMarkerStyle
    {
        esriAMSPlain = 0
    }
}
