// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPFunctionName: the name of a function a factory hands out (coclass name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFunctionName : GPFunctionNameClass
    {
    }
}
