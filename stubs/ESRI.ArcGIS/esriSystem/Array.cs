// Stand-in for the host's type ESRI.ArcGIS.esriSystem.Array.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>An ordered list of objects.</summary>
    [ProgId("esriSystem.Array")]
    public class Array : IArray
    {
        private readonly List<object> items = new List<object>();
        public int Count { get { return items.Count; } }
        public object Element(int index) { return items[index]; }
        public object get_Element(int index) { return items[index]; }
        public void Add(object unk) { items.Add(unk); }
        public void Insert(int index, object unk) { items.Insert(index, unk); }
        public void Remove(int index) { items.RemoveAt(index); }
        public void RemoveAll() { items.Clear(); }
    }
}
