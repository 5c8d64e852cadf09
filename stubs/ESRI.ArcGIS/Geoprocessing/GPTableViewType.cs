// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPTableViewType: the table view data type.
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPTableViewType : ESRI.ArcGIS.Geodatabase.IGPDataType
    {
    }
}
