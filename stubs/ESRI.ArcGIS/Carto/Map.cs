// Stand-in for the host's ESRI.ArcGIS.Carto.Map: a map (data frame) keeping its name and list of layers; also its own active view (nothing is drawn).
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    [ProgId("esriCarto.Map")]
    public class Map : IMap, IActiveView, IBasicMap, ITableCollection, IStandaloneTableCollection, IActiveViewEvents_Event, ISelectionEvents, IViewManager
    {
        public event IActiveViewEvents_SelectionChangedEventHandler SelectionChanged;
        public event IActiveViewEvents_FocusMapChangedEventHandler FocusMapChanged;
        /// <summary>Tells the listeners of SelectionChanged that the selection changed.</summary>
        void ISelectionEvents.SelectionChanged() { SelectionChanged?.Invoke(); }

        private readonly List<ILayer> layers = new List<ILayer>();

        public string Name { get; set; } = "Layers";
        /// <summary>The units of the map's coordinates (unknown until set).</summary>
        public ESRI.ArcGIS.esriSystem.esriUnits MapUnits { get; set; }
        public int LayerCount { get { return layers.Count; } }
        public bool UseSymbolLevels { get; set; }
        /// <summary>Whether the view raises its per-item drawing events (kept; nothing is drawn).</summary>
        public bool VerboseEvents { get; set; }
        public ILayer Layer(int index) { return layers[index]; }

        /// <summary>The layers of the map; with a uid, those whose class answers to it (an interface name or a type name).</summary>
        public IEnumLayer Layers(UID uid, bool recursive)
        {
            string filter = uid == null || uid.Value == null ? null : uid.Value.ToString();
            var list = new List<ILayer>();
            foreach (ILayer l in layers)
            {
                if (filter == null || Answers(l, filter)) list.Add(l);
            }
            return new EnumLayer(list);
        }

        private static bool Answers(object o, string id)
        {
            id = id.Trim();
            foreach (var t in o.GetType().GetInterfaces())
            {
                if (string.Equals(t.FullName, id, System.StringComparison.OrdinalIgnoreCase) || string.Equals(t.Name, id, System.StringComparison.OrdinalIgnoreCase)) return true;
                if (id.StartsWith("{") && string.Equals(t.GUID.ToString("B"), id, System.StringComparison.OrdinalIgnoreCase)) return true;
            }
            return string.Equals(o.GetType().FullName, id, System.StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>A new layer goes to the top of the list (index 0); a map without a coordinate system takes that of the
        /// first layer's data, as the host's does.</summary>
        public void AddLayer(ILayer layer)
        {
            if (layer == null) return;
            if (SpatialReference == null && ((layer as IFeatureLayer)?.FeatureClass ?? (object)(layer as IRasterLayer)?.Raster) is ESRI.ArcGIS.Geodatabase.IGeoDataset data)
                SpatialReference = data.SpatialReference;
            layers.Insert(0, layer);
        }
        public void DeleteLayer(ILayer layer) { layers.Remove(layer); }
        public void ClearLayers() { layers.Clear(); }
        public ISpatialReference SpatialReference { get; set; }
        public void ClearSelection() { }
        /// <summary>The number of selected features of the map's feature layers.</summary>
        public int SelectionCount { get { int n = 0; foreach (var l in layers) n += (l as IFeatureSelection)?.SelectionSet?.Count ?? 0; return n; } }
        public double MapScale { get; set; }

        public bool Expanded { get; set; } = true;

        /// <summary>The selected features of the map's feature layers, layer by layer.</summary>
        public ESRI.ArcGIS.Geodatabase.IEnumFeature FeatureSelection
        {
            get
            {
                var list = new List<ESRI.ArcGIS.Geodatabase.IFeature>();
                foreach (var l in layers)
                {
                    var sel = (l as IFeatureSelection)?.SelectionSet;
                    if (sel == null) continue;
                    ESRI.ArcGIS.Geodatabase.ICursor cur;
                    sel.Search(null, false, out cur);
                    for (var row = cur?.NextRow(); row != null; row = cur.NextRow())
                        if (row is ESRI.ArcGIS.Geodatabase.IFeature f) list.Add(f);
                }
                return new EnumFeatureList(list);
            }
        }

        // IStandaloneTableCollection: the map's standalone tables as table entries.
        private readonly List<IStandaloneTable> standaloneTables = new List<IStandaloneTable>();
        public int StandaloneTableCount { get { return standaloneTables.Count; } }
        public IStandaloneTable StandaloneTable(int index) { return standaloneTables[index]; }
        public void AddStandaloneTable(IStandaloneTable table) { if (table != null && !standaloneTables.Contains(table)) standaloneTables.Add(table); }
        public void RemoveStandaloneTable(IStandaloneTable table) { standaloneTables.Remove(table); }

        // ITableCollection: the same standalone tables (as the host's map, one list), by their tables.
        public int TableCount { get { return standaloneTables.Count; } }
        public ESRI.ArcGIS.Geodatabase.ITable Table(int index) { return standaloneTables[index].Table; }
        public void AddTable(ESRI.ArcGIS.Geodatabase.ITable table)
        {
            if (table != null && !standaloneTables.Exists(t => t.Table == table)) standaloneTables.Add(new StandaloneTable { Table = table });
        }
        public void RemoveTable(ESRI.ArcGIS.Geodatabase.ITable table) { standaloneTables.RemoveAll(t => t.Table == table); }

        // The map as its own view
        IMap IActiveView.FocusMap { get { return this; } set { } }
        /// <summary>The view's visible extent: a copy of its display's visible bounds (setting it sets them).</summary>
        public IEnvelope Extent
        {
            get { var b = ScreenDisplay.DisplayTransformation.VisibleBounds; var e = new ESRI.ArcGIS.Geometry.Envelope(); e.PutCoords(b.XMin, b.YMin, b.XMax, b.YMax); return e; }
            set { ScreenDisplay.DisplayTransformation.VisibleBounds = value; }
        }
        public void Refresh() { }
        public void Activate(int hWnd) { }
        /// <summary>The view's frame in 96-dpi pixels.</summary>
        public tagRECT ExportFrame { get { return new tagRECT { right = 800, bottom = 600 }; } }
        /// <summary>Nothing is drawn.</summary>
        public void Output(int hDC, int dpi, ref tagRECT pixelBounds, IEnvelope visibleBounds, object trackCancel) { }
        public void PartialRefresh(esriViewDrawPhase phase, object data, IEnvelope envelope) { }
        public ESRI.ArcGIS.Display.IScreenDisplay ScreenDisplay { get; } = new ESRI.ArcGIS.Display.ScreenDisplay();
        /// <summary>The map's own graphics, kept in order as a page keeps its elements.</summary>
        public IGraphicsContainer GraphicsContainer { get; } = new PageLayout();
    }
}
