// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.EnumIndex: walks a list of indexes.
using System.Collections.Generic;

namespace ESRI.ArcGIS.Geodatabase
{
    public class EnumIndex : IEnumIndex
    {
        private readonly List<IIndex> list;
        private int next;
        public EnumIndex(IEnumerable<IIndex> indexes) { list = new List<IIndex>(indexes); }
        public IIndex Next() { return next < list.Count ? list[next++] : null; }
        public void Reset() { next = 0; }
    }
}
