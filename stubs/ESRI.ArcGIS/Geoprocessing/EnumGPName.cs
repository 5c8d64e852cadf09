// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.EnumGPName: a list of function names, filled through IArray.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class EnumGPName : IEnumGPName, IArray
    {
        private readonly System.Collections.Generic.List<object> _items = new System.Collections.Generic.List<object>();
        private int _pos;
        public IGPName Next()
        {
            while (_pos < _items.Count) { var n = _items[_pos++] as IGPName; if (n != null) return n; }
            return null;
        }
        public void Reset() { _pos = 0; }
        public int Count { get { return _items.Count; } }
        public object Element(int index) { return _items[index]; }
        public object get_Element(int index) { return _items[index]; }
        public void Add(object unk) { _items.Add(unk); }
        public void Insert(int index, object unk) { _items.Insert(index, unk); }
        public void Remove(int index) { _items.RemoveAt(index); }
        public void RemoveAll() { _items.Clear(); }
    }
}
