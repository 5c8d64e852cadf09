// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.MxDocument: the map document with its focus map, active view and document events.
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;

namespace ESRI.ArcGIS.ArcMapUI
{
    [ProgId("esriArcMapUI.MxDocument")]
    public class MxDocument : IDocument, IMxDocument, IDocumentEvents_Event
    {
        private IMap focusMap;
        private IActiveView activeView;

        public MxDocument() : this(null) { }

        public MxDocument(IApplication parent)
        {
            Parent = parent;
            focusMap = new Map();
            activeView = focusMap as IActiveView;
        }

        // IDocument
        public string Title { get; set; } = "Untitled";
        /// <summary>How near, in map units, a click finds a feature: 3 pixels of the active view's display (a view
        /// that shows no extent yet takes a pixel for a map unit).</summary>
        public double SearchTolerance { get { return searchPixels * MapUnitsPerPixel(); } set { searchPixels = value / MapUnitsPerPixel(); } }
        private double searchPixels = 3;
        private double MapUnitsPerPixel()
        {
            var t = activeView?.ScreenDisplay?.DisplayTransformation;
            var b = t?.VisibleBounds;
            if (b == null || b.IsEmpty) return 1;
            var f = t.DeviceFrame;
            double r = System.Math.Max((b.XMax - b.XMin) / System.Math.Max(1, f.right - f.left), (b.YMax - b.YMin) / System.Math.Max(1, f.bottom - f.top));
            return r > 0 ? r : 1;
        }
        public IApplication Parent { get; set; }
        /// <summary>Set by the program that holds the commands.</summary>
        public ICommandBars CommandBars { get; set; }

        // IMxDocument
        /// <summary>A new focus map also becomes the active view when the old focus map was it.</summary>
        public IMap FocusMap
        {
            get { return focusMap; }
            set
            {
                bool viewFollows = ReferenceEquals(activeView, focusMap);
                focusMap = value;
                if (viewFollows) ActiveView = value as IActiveView;
            }
        }

        public IActiveView ActiveView
        {
            get { return activeView; }
            set
            {
                activeView = value;
                if (value is IMap) focusMap = (IMap)value;
                var h = ActiveViewChanged; if (h != null) h();
            }
        }

        /// <summary>The document's page, showing the focus map.</summary>
        public IPageLayout PageLayout { get; set; } = new PageLayout();

        public void UpdateContents() { }

        private MapList maps;
        /// <summary>The document's maps; the focus map is always among them.</summary>
        public IMaps Maps { get { if (maps == null) maps = new MapList(); if (focusMap != null && !maps.Items.Contains(focusMap)) maps.Items.Insert(0, focusMap); return maps; } }
        public IContentsView CurrentContentsView { get; set; }
        public IContentsView ContentsView(int index) { return CurrentContentsView; }
        private sealed class MapList : IMaps
        {
            public readonly System.Collections.Generic.List<IMap> Items = new System.Collections.Generic.List<IMap>();
            public int Count { get { return Items.Count; } }
            public IMap Item(int index) { return Items[index]; }
            public IMap Create() { return new Map(); }
            public void Add(IMap map) { if (map != null && !Items.Contains(map)) Items.Add(map); }
            public void Remove(IMap map) { Items.Remove(map); }
        }

        // IDocumentEvents_Event
        public event IDocumentEvents_NewDocumentEventHandler NewDocument;
        public event IDocumentEvents_OpenDocumentEventHandler OpenDocument;
        public event IDocumentEvents_CloseDocumentEventHandler CloseDocument;
        public event IDocumentEvents_ActiveViewChangedEventHandler ActiveViewChanged;
        public event IDocumentEvents_MapsChangedEventHandler MapsChanged;

        /// <summary>The program tells the document's listeners that a new document is there.</summary>
        public void FireNewDocument() { var h = NewDocument; if (h != null) h(); }
        /// <summary>The program tells the document's listeners that a document was opened.</summary>
        public void FireOpenDocument() { var h = OpenDocument; if (h != null) h(); }
        public void FireCloseDocument() { var h = CloseDocument; if (h != null) h(); }
        public void FireMapsChanged() { var h = MapsChanged; if (h != null) h(); }
    }
}
