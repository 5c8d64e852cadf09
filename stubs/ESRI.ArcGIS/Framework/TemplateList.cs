// Stand-in for the host's template list behind IApplication.Templates: normal template first, the open document last.
using System.Collections.Generic;

namespace ESRI.ArcGIS.Framework
{
    public class TemplateList : ITemplates
    {
        private readonly List<string> items = new List<string>();
        public int Count { get { return items.Count; } }
        public string Item(int index) { return items[index]; }
        public void Add(string path) { items.Add(path); }
        public void Clear() { items.Clear(); }
    }
}
