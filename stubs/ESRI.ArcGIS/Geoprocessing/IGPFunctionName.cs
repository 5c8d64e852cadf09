// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPFunctionName: the name object of a geoprocessing function.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPFunctionName
    {
        string MinimumProduct { get; set; }
    }
}
