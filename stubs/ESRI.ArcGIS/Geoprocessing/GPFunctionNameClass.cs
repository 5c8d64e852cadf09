// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPFunctionNameClass: the name of a function a factory hands out: keeps its name, category and factory.
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFunctionNameClass : IGPFunctionName, ESRI.ArcGIS.Geodatabase.IGPName
    {
    }
}
