// Stand-in for the host's ESRI.ArcGIS.Framework.IDockableWindowManager.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Framework
{
    public interface IDockableWindowManager
    {
        IDockableWindow GetDockableWindow(UID dockWindowID);
    }
}
