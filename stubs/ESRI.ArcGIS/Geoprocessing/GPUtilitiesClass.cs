// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass.
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPUtilitiesClass : GPUtilities { }
}
