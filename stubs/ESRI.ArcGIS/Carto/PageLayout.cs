// Stand-in for the host's ESRI.ArcGIS.Carto.PageLayout: a letter-size page keeping its graphic elements in order (nothing is drawn).
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    [ProgId("esriCarto.PageLayout")]
    public class PageLayout : IPageLayout, IActiveView, IGraphicsContainer, IGraphicsContainerSelect, IActiveViewEvents_Event
    {
        public event IActiveViewEvents_SelectionChangedEventHandler SelectionChanged;
        public event IActiveViewEvents_FocusMapChangedEventHandler FocusMapChanged;

        private readonly List<IElement> elements = new List<IElement>();
        private readonly List<IElement> selected = new List<IElement>();
        private int position;

        // IActiveView: the page's own view.
        public IMap FocusMap { get; set; }
        /// <summary>
        /// A plain stored value here, not tied to ScreenDisplay's visible bounds as the ArcObjects
        /// view extent is.
        /// </summary>
        public IEnvelope Extent { get; set; }
        /// <summary>
        /// Refresh, PartialRefresh and Activate do nothing here, unlike ArcObjects, where they
        /// redraw the view or bind it to a window.
        /// </summary>
        public void Refresh() { }
        public void PartialRefresh(esriViewDrawPhase phase, object data, IEnvelope envelope) { }
        public void Activate(int hWnd) { }
        /// <summary>An 8.5 x 11 inch page in 96-dpi pixels.</summary>
        public tagRECT ExportFrame { get { return new tagRECT { right = 816, bottom = 1056 }; } }
        /// <summary>Nothing is drawn.</summary>
        public void Output(int hDC, int dpi, ref tagRECT pixelBounds, IEnvelope visibleBounds, object trackCancel) { }

        public ESRI.ArcGIS.Display.IScreenDisplay ScreenDisplay { get; } = new ESRI.ArcGIS.Display.ScreenDisplay();
        public IGraphicsContainer GraphicsContainer { get { return this; } }

        // IGraphicsContainer: index 0 is the back.
        public void Reset() { position = 0; }
        public IElement Next() { return position < elements.Count ? elements[position++] : null; }
        /// <summary>The new element goes on top.</summary>
        public void AddElement(IElement element, int zorder) { elements.Add(element); }
        public void DeleteElement(IElement element)
        {
            int i = elements.IndexOf(element);
            if (i < 0) return;
            elements.RemoveAt(i);
            if (i < position) position--;
            selected.Remove(element);
        }
        public void DeleteAllElements() { elements.Clear(); selected.Clear(); position = 0; }
        public object FindFrame(object frameObject)
        {
            foreach (IElement e in elements) if (e is IMapFrame f && ReferenceEquals(f.Map, frameObject)) return e;
            // The host's page holds a frame of each map of the document: a map without one gets it here.
            if (frameObject is IMap map) { var frame = new MapFrame { Map = map }; elements.Insert(0, frame); if (position > 0) position++; return frame; }
            return null;
        }
        public void SendToBack(IEnumElement list)
        {
            var moved = new List<IElement>();
            list.Reset();
            for (IElement e = list.Next(); e != null; e = list.Next()) if (elements.Remove(e)) moved.Add(e);
            elements.InsertRange(0, moved);
        }

        // IGraphicsContainerSelect
        public void SelectElement(IElement element) { if (element != null && !selected.Contains(element)) selected.Add(element); }
        public IEnumElement SelectedElements { get { return new ElementList(selected); } }

        private class ElementList : IEnumElement
        {
            private readonly List<IElement> items;
            private int pos;
            public ElementList(IEnumerable<IElement> items) { this.items = new List<IElement>(items); }
            public void Reset() { pos = 0; }
            public IElement Next() { return pos < items.Count ? items[pos++] : null; }
        }
    }
}
