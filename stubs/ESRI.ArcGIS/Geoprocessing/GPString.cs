// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPString: a text value.
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    [ProgId("esriGeoprocessing.GPString")]
    public class GPString : IGPString, IGPValue
    {
        public string Value { get; set; }
        public virtual IGPDataType DataType { get { return null; } }
        public bool IsEmpty() { return string.IsNullOrEmpty(Value); }
        public void Empty() { Value = null; }
        public string GetAsText() { return Value ?? ""; }
        public IGPMessage SetAsText(string text) { Value = text; return new GPMessage(); }
    }
}
