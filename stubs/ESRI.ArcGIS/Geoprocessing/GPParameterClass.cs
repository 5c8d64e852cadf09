// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPParameterClass: a parameter (the COM class name of GPParameter).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPParameterClass : GPParameter
    {
    }
}
