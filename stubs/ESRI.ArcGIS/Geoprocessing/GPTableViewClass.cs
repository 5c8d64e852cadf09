// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPTableViewClass: a table view value (COM class name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPTableViewClass : GPTableView
    {
    }
}
