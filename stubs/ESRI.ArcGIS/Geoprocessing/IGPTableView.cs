// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPTableView: a table view value.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPTableView : ESRI.ArcGIS.Geodatabase.IGPValue
    {
    }
}
