// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.esriGPParameterType.
namespace ESRI.ArcGIS.Geoprocessing
{
    public enum esriGPParameterType
    {
        esriGPParameterTypeRequired = 0,
        esriGPParameterTypeOptional = 1,
        esriGPParameterTypeDerived = 2
    }
}
