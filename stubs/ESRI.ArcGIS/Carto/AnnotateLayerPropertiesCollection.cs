// Stand-in for the host's type ESRI.ArcGIS.Carto.AnnotateLayerPropertiesCollection: a layer's label classes.
using System.Collections.Generic;

namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.AnnotateLayerPropertiesCollection")]
    public class AnnotateLayerPropertiesCollection : IAnnotateLayerPropertiesCollection
    {
        /// <summary>
        /// Only Add, Count and QueryItem are kept here, while the host's collection can also
        /// remove, clear and sort its items.
        /// </summary>
        private readonly List<IAnnotateLayerProperties> items = new List<IAnnotateLayerProperties>();
        public int Count { get { return items.Count; } }
        public void Add(IAnnotateLayerProperties item) { items.Add(item); }
        public void QueryItem(int index, out IAnnotateLayerProperties properties) { properties = items[index]; }
        public void QueryItem(int index, out IAnnotateLayerProperties properties, out object placedElements, out object unplacedElements)
        {
            properties = items[index]; placedElements = null; unplacedElements = null;
        }
    }
}
