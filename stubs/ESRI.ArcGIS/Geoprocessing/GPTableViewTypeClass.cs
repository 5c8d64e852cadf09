// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPTableViewTypeClass: the table view data type (COM class name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPTableViewTypeClass : GPTableViewType
    {
    }
}
