// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.GpEnumList: a list of names; Next gives "" after the last.
using System.Collections.Generic;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GpEnumList : IGpEnumList
    {
        private readonly List<string> _names;
        private int _pos;
        public GpEnumList(IEnumerable<string> names) { _names = new List<string>(names); }
        public string Next() { return _pos < _names.Count ? _names[_pos++] : ""; }
        public void Reset() { _pos = 0; }
    }
}
