// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPValueTableClass: a table of values (COM class name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPValueTableClass : GPValueTable
    {
    }
}
