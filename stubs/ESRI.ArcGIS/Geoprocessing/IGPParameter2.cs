// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPParameter2: a parameter (the members of IGPParameter).
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPParameter2 : IGPParameter
    {
    }
}
