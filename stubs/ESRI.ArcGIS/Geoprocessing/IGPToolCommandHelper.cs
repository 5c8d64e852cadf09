// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper: runs a toolbox tool with its dialog.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPToolCommandHelper
    {
        void SetTool(IGPTool tool);
        void Invoke(object parameters);
    }
}
