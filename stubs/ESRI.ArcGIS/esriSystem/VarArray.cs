// Stand-in for the host's type ESRI.ArcGIS.esriSystem.VarArray.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>An ordered list of values (the geoprocessor's parameter lists).</summary>
    [ProgId("esriSystem.VarArray")]
    public class VarArray : IVariantArray
    {
        private readonly List<object> items = new List<object>();
        public int Count { get { return items.Count; } }
        public object Element(int index) { return items[index]; }
        public object get_Element(int index) { return items[index]; }
        public void Add(object element) { items.Add(element); }
        public void Insert(int index, object element) { items.Insert(index, element); }
        public void Remove(int index) { items.RemoveAt(index); }
        public void RemoveAll() { items.Clear(); }
        public void Clear() { items.Clear(); }
    }
}
