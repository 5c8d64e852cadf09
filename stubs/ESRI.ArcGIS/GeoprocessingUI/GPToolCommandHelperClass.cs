// Stand-in for the host's ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelperClass: GPToolCommandHelper (COM class name).
namespace ESRI.ArcGIS.GeoprocessingUI
{
    public class GPToolCommandHelperClass : GPToolCommandHelper
    {
    }
}
