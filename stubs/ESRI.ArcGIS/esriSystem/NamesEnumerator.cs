// Stand-in for the host's type ESRI.ArcGIS.esriSystem.NamesEnumerator.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>A list of name objects, walked in the order they were added.</summary>
    [ProgId("esriSystem.NamesEnumerator")]
    public class NamesEnumerator : IEnumName, IEnumNameEdit
    {
        private readonly List<IName> names = new List<IName>();
        private int position;
        public void Add(IName Name) { names.Add(Name); }
        public void Remove(IName Name) { names.Remove(Name); }
        public IName Next() { return position < names.Count ? names[position++] : null; }
        public void Reset() { position = 0; }
    }
}
