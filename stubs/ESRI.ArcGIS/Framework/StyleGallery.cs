// Stand-in for the host's type ESRI.ArcGIS.Framework.StyleGallery: the session's style items, kept in memory
// (no style files are read); an added colour ramp goes under "Color Ramps".
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Display;

namespace ESRI.ArcGIS.Framework
{
    [System.Runtime.InteropServices.ProgId("esriFramework.StyleGallery")]
    public class StyleGallery : IStyleGallery
    {
        private static readonly List<KeyValuePair<string, IStyleGalleryItem>> items = new List<KeyValuePair<string, IStyleGalleryItem>>();

        private class EnumItems : IEnumStyleGalleryItem
        {
            private readonly List<IStyleGalleryItem> list; private int i;
            public EnumItems(IEnumerable<IStyleGalleryItem> l) { list = l.ToList(); }
            public IStyleGalleryItem Next() { return i < list.Count ? list[i++] : null; }
            public void Reset() { i = 0; }
        }

        /// <summary>
        /// styleSet is ignored, so items from every style match, while the host limits the list to
        /// the given style.
        /// </summary>
        public IEnumStyleGalleryItem Items(string className, string styleSet, string category)
        {
            return new EnumItems(items.Where(p => p.Key == className && (string.IsNullOrEmpty(category) || p.Value.Category == category)).Select(p => p.Value));
        }

        public void AddItem(IStyleGalleryItem item)
        {
            string cls = item.Item is IColorRamp ? "Color Ramps" : item.Item is IFillSymbol ? "Fill Symbols" : item.Item is ILineSymbol ? "Line Symbols" : item.Item is IMarkerSymbol ? "Marker Symbols" : "";
            items.Add(new KeyValuePair<string, IStyleGalleryItem>(cls, item));
        }
    }
}
