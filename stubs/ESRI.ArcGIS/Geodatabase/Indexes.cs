// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.Indexes.
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>The indexes of a table (kept, not used).</summary>
    public class Indexes : IIndexes
    {
        internal readonly List<IIndex> List = new List<IIndex>();
        public int IndexCount { get { return List.Count; } }
        public IIndex Index(int index) { return List[index]; }
        public bool FindIndex(string name, out int index)
        {
            index = List.FindIndex(i => string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase));
            return index >= 0;
        }
        public IEnumIndex FindIndexesByFieldName(string fieldName)
        {
            return new EnumIndex(List.FindAll(i => i.Fields != null && i.Fields.FindField(fieldName) >= 0));
        }
    }
}
