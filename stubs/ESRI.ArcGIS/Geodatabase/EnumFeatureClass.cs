// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.EnumFeatureClass.
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A list of feature classes read one by one.</summary>
    public class EnumFeatureClass : IEnumFeatureClass
    {
        private readonly List<IFeatureClass> items; private int position;
        public EnumFeatureClass(List<IFeatureClass> items) { this.items = items; }
        public IFeatureClass Next() { return position < items.Count ? items[position++] : null; }
        public void Reset() { position = 0; }
    }
}
