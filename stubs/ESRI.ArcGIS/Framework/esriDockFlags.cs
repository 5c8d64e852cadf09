// Stand-in for the host's ESRI.ArcGIS.Framework.esriDockFlags.
namespace ESRI.ArcGIS.Framework
{
    public enum esriDockFlags
    {
        esriDockLeft = 1,
        esriDockRight = 2,
        esriDockTop = 4,
        esriDockBottom = 8,
        esriDockFloat = 16,
        esriDockTabbed = 32,
        esriDockShow = 128,
        esriDockHide = 256
    }
}
