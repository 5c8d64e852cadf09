// Stand-in for the host's ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension: the toolbox extension of the application.
namespace ESRI.ArcGIS.GeoprocessingUI
{
    public interface IArcToolboxExtension
    {
        IArcToolbox ArcToolbox { get; }
    }
}
