// Stands in for Steema.TeeChart.ToolsCollection: the tools of a chart.
using System.Collections.Generic;

namespace Steema.TeeChart
{
    public class ToolsCollection
    {
        private readonly List<Tools.Tool> items = new List<Tools.Tool>();
        public void Add(Tools.Tool t) { items.Add(t); }
        public int Count { get { return items.Count; } }
    }
}
