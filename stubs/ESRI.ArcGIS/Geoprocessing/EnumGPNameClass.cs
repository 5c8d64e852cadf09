// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.EnumGPNameClass: a list of function names.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class EnumGPNameClass : ESRI.ArcGIS.Geodatabase.IEnumGPName, ESRI.ArcGIS.esriSystem.IArray
    {
        private readonly System.Collections.Generic.List<IGPName> _names = new System.Collections.Generic.List<IGPName>();
        private int _pos;
        public void Add(IGPName name) { _names.Add(name); }
        public IGPName Next() { return _pos < _names.Count ? _names[_pos++] : null; }
        public void Reset() { _pos = 0; }
        // Filled through IArray too, as the host's class is (a name that is not an IGPName is skipped).
        int ESRI.ArcGIS.esriSystem.IArray.Count { get { return _names.Count; } }
        object ESRI.ArcGIS.esriSystem.IArray.Element(int index) { return _names[index]; }
        object ESRI.ArcGIS.esriSystem.IArray.get_Element(int index) { return _names[index]; }
        void ESRI.ArcGIS.esriSystem.IArray.Add(object unk) { if (unk is IGPName n) _names.Add(n); }
        void ESRI.ArcGIS.esriSystem.IArray.Insert(int index, object unk) { if (unk is IGPName n) _names.Insert(index, n); }
        void ESRI.ArcGIS.esriSystem.IArray.Remove(int index) { _names.RemoveAt(index); }
        void ESRI.ArcGIS.esriSystem.IArray.RemoveAll() { _names.Clear(); }
    }
}
