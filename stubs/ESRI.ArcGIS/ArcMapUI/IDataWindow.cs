// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.IDataWindow: a window of the application (none are open here).
namespace ESRI.ArcGIS.ArcMapUI
{
    public interface IDataWindow
    {
        void Show(bool bShow);
    }
}
