// Stand-in for the host's name mapping enumerator (IEnumNameMapping) that the GeoDatabaseDistributed stand-ins hand out.
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public class EnumNameMapping : IEnumNameMapping
    {
        internal readonly List<INameMapping> Items = new List<INameMapping>();
        private int position;
        public INameMapping Next() { return position < Items.Count ? Items[position++] : null; }
        public void Reset() { position = 0; }
    }
}
