// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.
namespace ESRI.ArcGIS.Geoprocessing
{
    public enum esriGPParameterDirection
    {
        esriGPParameterDirectionInput = 0,
        esriGPParameterDirectionOutput = 1
    }
}
