// Stand-in for the host's ESRI.ArcGIS.SystemUI.IToolControl (a command that puts a control on a toolbar).
namespace ESRI.ArcGIS.SystemUI
{
    public interface IToolControl
    {
        int hWnd { get; }
        bool OnDrop(esriCmdBarType barType);
        void OnFocus(ICompletionNotify complete);
    }
}
