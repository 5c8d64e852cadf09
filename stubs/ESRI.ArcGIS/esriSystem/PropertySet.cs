// Stand-in for the host's type ESRI.ArcGIS.esriSystem.PropertySet.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>Named values, looked up without regard to case, kept in the order they were set.</summary>
    [ProgId("esriSystem.PropertySet")]
    public class PropertySet : IPropertySet
    {
        private readonly List<KeyValuePair<string, object>> items = new List<KeyValuePair<string, object>>();
        private int IndexOf(string name) { return items.FindIndex(p => string.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase)); }
        public int Count { get { return items.Count; } }
        public void SetProperty(string name, object value)
        {
            int i = IndexOf(name);
            if (i >= 0) items[i] = new KeyValuePair<string, object>(items[i].Key, value);
            else items.Add(new KeyValuePair<string, object>(name, value));
        }
        public object GetProperty(string name)
        {
            int i = IndexOf(name);
            if (i < 0) throw new COMException("The property " + name + " is not in the property set.");
            return items[i].Value;
        }
        public void GetAllProperties(out object names, out object values)
        {
            names = items.Select(p => (object)p.Key).ToArray();
            values = items.Select(p => p.Value).ToArray();
        }
        public void GetProperties(object names, out object values)
        {
            var list = new List<object>();
            foreach (object n in (System.Collections.IEnumerable)names) list.Add(GetProperty(Convert.ToString(n)));
            values = list.ToArray();
        }
        public void SetProperties(object names, object values)
        {
            var n = ((System.Collections.IEnumerable)names).Cast<object>().ToArray();
            var v = ((System.Collections.IEnumerable)values).Cast<object>().ToArray();
            for (int i = 0; i < n.Length; i++) SetProperty(Convert.ToString(n[i]), v[i]);
        }
        public void RemoveProperty(string name) { int i = IndexOf(name); if (i >= 0) items.RemoveAt(i); }
        public bool IsEqual(IPropertySet propertySet)
        {
            if (propertySet == null || propertySet.Count != Count) return false;
            foreach (var p in items)
            {
                object other;
                try { other = propertySet.GetProperty(p.Key); } catch (COMException) { return false; }
                if (!Equals(Convert.ToString(other), Convert.ToString(p.Value))) return false;
            }
            return true;
        }
    }
}
