// Stand-in for the host's type ESRI.ArcGIS.esriSystem.Set.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>An unordered set of objects (each once) with a reading position.</summary>
    [ProgId("esriSystem.Set")]
    public class Set : ISet
    {
        private readonly List<object> items = new List<object>();
        private int position;
        public int Count { get { return items.Count; } }
        public void Add(object unk) { if (!items.Contains(unk)) items.Add(unk); }
        public void Remove(object unk) { items.Remove(unk); }
        public void RemoveAll() { items.Clear(); position = 0; }
        public bool Find(object unk) { return items.Contains(unk); }
        public void Reset() { position = 0; }
        public object Next() { return position < items.Count ? items[position++] : null; }
    }
}
