// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPCodedValueDomain: keeps its codes (value text and name) in order;
// a value is valid when its text is one of the codes (as the host's keywords, in any case).
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    [ProgId("esriGeoprocessing.GPCodedValueDomain")]
    public class GPCodedValueDomain : IGPCodedValueDomain
    {
        private readonly List<KeyValuePair<string, string>> _codes = new List<KeyValuePair<string, string>>();

        public void AddCode(IGPValue Value, string Name) { _codes.Add(new KeyValuePair<string, string>(Value == null ? "" : Value.GetAsText(), Name)); }
        public void AddStringCode(string Value, string Name) { _codes.Add(new KeyValuePair<string, string>(Value, Name)); }
        public int CodeCount { get { return _codes.Count; } }
        public IGPValue Value(int index) { return new GPString { Value = _codes[index].Key }; }
        public string Name(int index) { return _codes[index].Value; }

        public IGPMessage ValidateValue(IGPValue value)
        {
            string text = value == null ? "" : value.GetAsText();
            foreach (var c in _codes)
                if (string.Equals(c.Key, text, System.StringComparison.OrdinalIgnoreCase) || string.Equals(c.Value, text, System.StringComparison.OrdinalIgnoreCase)) return new GPMessage();
            return new GPMessage(esriGPMessageType.esriGPMessageTypeError, 1, "Value is not a member of the domain: " + text);
        }
    }
}
