// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPTableView: a table view value (its text is the table's catalog path).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPTableView : GPString, IGPTableView
    {
        public override ESRI.ArcGIS.Geodatabase.IGPDataType DataType { get { return new GPTableViewType(); } }
    }
}
