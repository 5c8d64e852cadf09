// Stand-in for the host's ESRI.ArcGIS.SystemUI.ICompletionNotify.
namespace ESRI.ArcGIS.SystemUI
{
    public interface ICompletionNotify
    {
        void SetComplete();
    }
}
