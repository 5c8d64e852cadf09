// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPParameter3: a geoprocessing function's parameter (third version, read side).
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPParameter3 : IGPParameter
    {
    }
}
