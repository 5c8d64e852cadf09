// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPStringClass: a text value (COM class name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPStringClass : GPString
    {
    }
}
