// Stand-in for the host's ESRI.ArcGIS.GeoprocessingUI.IArcToolbox: the toolbox; finds a tool by name.
namespace ESRI.ArcGIS.GeoprocessingUI
{
    public interface IArcToolbox
    {
        ESRI.ArcGIS.Geoprocessing.IGPTool GetToolbyNameString(string Name);
    }
}
