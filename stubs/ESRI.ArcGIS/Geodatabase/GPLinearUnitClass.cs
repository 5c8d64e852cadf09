// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLinearUnitClass: a linear unit value.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLinearUnitClass : IGPLinearUnit
    {
        public double Value { get; set; }
        public ESRI.ArcGIS.esriSystem.esriUnits Units { get; set; }
        protected string _text;
        public virtual IGPDataType DataType { get { return new GPLinearUnitTypeClass(); } }
        public bool IsEmpty() { return string.IsNullOrEmpty(_text); }
        public void Empty() { _text = null; }
        public virtual string GetAsText() { return _text ?? (Value.ToString(System.Globalization.CultureInfo.InvariantCulture) + " " + Units.ToString().Replace("esri", "")); }
        public virtual IGPMessage SetAsText(string text) { _text = text; return new GPMessage(); }
    }
}
