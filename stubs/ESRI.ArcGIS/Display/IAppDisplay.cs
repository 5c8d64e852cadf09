// Stand-in for the host's ESRI.ArcGIS.Display.IAppDisplay: the application's display and its focus screen.
namespace ESRI.ArcGIS.Display
{
    public interface IAppDisplay
    {
        IScreenDisplay FocusScreen { get; }
    }
}
