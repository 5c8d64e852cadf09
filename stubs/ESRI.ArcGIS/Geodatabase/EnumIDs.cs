// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.EnumIDs.
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A list of object IDs read one by one (-1 at the end).</summary>
    public class EnumIDs : IEnumIDs
    {
        private readonly List<int> ids; private int position;
        internal EnumIDs(List<int> ids) { this.ids = ids; }
        public int Next() { return position < ids.Count ? ids[position++] : -1; }
        public void Reset() { position = 0; }
    }
}
