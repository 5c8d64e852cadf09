// Stand-in for the host's ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper: runs a toolbox tool (no dialogs here).
namespace ESRI.ArcGIS.GeoprocessingUI
{
    public class GPToolCommandHelper : ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper2
    {
    }
}
