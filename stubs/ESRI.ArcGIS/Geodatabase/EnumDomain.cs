// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.EnumDomain.
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A list of domains read one by one.</summary>
    public class EnumDomain : IEnumDomain
    {
        private readonly List<IDomain> items; private int position;
        public EnumDomain(List<IDomain> items) { this.items = items; }
        public IDomain Next() { return position < items.Count ? items[position++] : null; }
        public void Reset() { position = 0; }
    }
}
