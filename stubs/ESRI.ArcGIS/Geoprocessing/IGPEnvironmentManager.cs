// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager: the geoprocessor's environment settings.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPEnvironmentManager
    {
        ESRI.ArcGIS.Geodatabase.IGPEnvironment FindEnvironment(string Name);
    }
}
