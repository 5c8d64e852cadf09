// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.EnumGPNameClass: a list of function names.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class EnumGPNameClass : ESRI.ArcGIS.Geodatabase.IEnumGPName
    {
        private readonly System.Collections.Generic.List<IGPName> _names = new System.Collections.Generic.List<IGPName>();
        private int _pos;
        public void Add(IGPName name) { _names.Add(name); }
        public IGPName Next() { return _pos < _names.Count ? _names[_pos++] : null; }
        public void Reset() { _pos = 0; }
    }
}
