// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.EnumSubtype.
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A list of subtypes (code and name) read one by one.</summary>
    public class EnumSubtype : IEnumSubtype
    {
        internal readonly List<KeyValuePair<int, string>> Items = new List<KeyValuePair<int, string>>();
        private int position;
        public string Next(out int subtypeCode)
        {
            if (position >= Items.Count) { subtypeCode = 0; return null; }
            var kv = Items[position++]; subtypeCode = kv.Key; return kv.Value;
        }
        public void Reset() { position = 0; }
    }
}
