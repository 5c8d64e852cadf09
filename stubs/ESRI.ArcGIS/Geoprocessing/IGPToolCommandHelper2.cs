// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper2: runs a toolbox tool with its dialog, modal.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPToolCommandHelper2 : IGPToolCommandHelper
    {
    }
}
