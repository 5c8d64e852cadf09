// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.TableView: keeps its table; nothing is shown, so reloading and redrawing do nothing.
namespace ESRI.ArcGIS.ArcMapUI
{
    [System.Runtime.InteropServices.ProgId("esriArcMapUI.TableView")]
    public class TableView : ITableView, ITableControl
    {
        public ESRI.ArcGIS.Geodatabase.ITable Table { get; set; }
        public void RemoveAndReloadCache() { }
        public void EditChanged() { }
        public void Redraw() { }
    }
}
