// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.TableView: keeps its table; nothing is shown, so reloading and redrawing do nothing.
namespace ESRI.ArcGIS.ArcMapUI
{
    [System.Runtime.InteropServices.ProgId("esriArcMapUI.TableView")]
    public class TableView : ITableView, ITableControl
    {
        public ESRI.ArcGIS.Geodatabase.ITable Table { get; set; }
        public ESRI.ArcGIS.Geodatabase.IQueryFilter QueryFilter { get; set; }
        private ESRI.ArcGIS.Geodatabase.ISelectionSet _selection;
        /// <summary>The rows selected in the view: none until something selects them.</summary>
        public ESRI.ArcGIS.Geodatabase.ISelectionSet SelectionSet
        {
            get
            {
                if (_selection == null && Table != null)
                    _selection = Table.Select(QueryFilter, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionEmpty, null);
                return _selection;
            }
        }
        public void RemoveAndReloadCache() { }
        public void EditChanged() { }
        public void Redraw() { }
    }
}
