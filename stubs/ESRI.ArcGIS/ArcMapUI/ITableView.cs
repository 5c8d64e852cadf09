// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.ITableView: a view of a table's rows.
namespace ESRI.ArcGIS.ArcMapUI
{
    public interface ITableView
    {
        ESRI.ArcGIS.Geodatabase.ITable Table { get; set; }
        ESRI.ArcGIS.Geodatabase.IQueryFilter QueryFilter { get; set; }
        ESRI.ArcGIS.Geodatabase.ISelectionSet SelectionSet { get; }
    }
}
