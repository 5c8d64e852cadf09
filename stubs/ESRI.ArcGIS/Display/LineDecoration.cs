// Stand-in for the host's type ESRI.ArcGIS.Display.LineDecoration: keeps its elements.
using System.Collections.Generic;

namespace ESRI.ArcGIS.Display
{
    public class LineDecoration : ILineDecoration
    {
        private readonly List<object> _elements = new List<object>();
        public void AddElement(object element) { _elements.Add(element); }
        public int ElementCount { get { return _elements.Count; } }
    }
}
