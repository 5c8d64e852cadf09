// Stand-in for the host's type ESRI.ArcGIS.ArcMapUI.TableWindow: keeps its table and whether it is shown;
// a shown window is found again by its stand-alone table (no window is drawn).
using System.Collections.Generic;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;

namespace ESRI.ArcGIS.ArcMapUI
{
    [System.Runtime.InteropServices.ProgId("esriArcMapUI.TableWindow")]
    public class TableWindow : ITableWindow2
    {
        private static readonly List<TableWindow> shown = new List<TableWindow>();
        private bool visible;
        public ESRI.ArcGIS.Geodatabase.ITable Table { get; set; }
        public IStandaloneTable StandaloneTable { get; set; }
        public bool ShowSelected { get; set; }
        public IApplication Application { get; set; }
        public bool IsVisible() { return visible; }
        /// <summary>The window's grid (nothing is drawn, so it reloads and redraws nothing).</summary>
        public ITableControl TableControl { get; } = new TableView();
        public void Show(bool bShow)
        {
            visible = bShow;
            lock (shown) { shown.Remove(this); if (bShow) shown.Add(this); }
        }
        public ITableWindow2 FindViaStandaloneTable(IStandaloneTable pStandaloneTable)
        {
            lock (shown) return shown.Find(w => w.StandaloneTable == pStandaloneTable);
        }
    }
}
