// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.EnumRelationshipClass.
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A list of relationship classes.</summary>
    public class EnumRelationshipClass : IEnumRelationshipClass
    {
        internal readonly List<IRelationshipClass> Items = new List<IRelationshipClass>();
        private int position;
        public IRelationshipClass Next() { return position < Items.Count ? Items[position++] : null; }
        public void Reset() { position = 0; }
    }
}
