// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.IMxApplication: marks the map application (commands check the hook for it).
namespace ESRI.ArcGIS.ArcMapUI
{
    public interface IMxApplication
    {
        ESRI.ArcGIS.Display.IAppDisplay Display { get; }
    }
}
