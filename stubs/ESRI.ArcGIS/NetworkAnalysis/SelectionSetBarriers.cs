// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.SelectionSetBarriers: the barrier elements added.
using System.Collections.Generic;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public class SelectionSetBarriers : ISelectionSetBarriers
    {
        private readonly List<KeyValuePair<int, int>> items = new List<KeyValuePair<int, int>>();
        public void Add(int userClassID, int userID) { items.Add(new KeyValuePair<int, int>(userClassID, userID)); }
    }
}
