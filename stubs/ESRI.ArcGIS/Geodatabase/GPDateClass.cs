// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDateClass: a date value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDateClass : IGPDate
    {
        public System.DateTime Value { get; set; }
        private bool _empty = true;
        public IGPDataType DataType { get { return new GPDateTypeClass(); } }
        public bool IsEmpty() { return _empty; }
        public void Empty() { _empty = true; Value = default(System.DateTime); }
        public string GetAsText() { return _empty ? "" : Value.ToString("s"); }
        public IGPMessage SetAsText(string text)
        {
            System.DateTime v;
            if (System.DateTime.TryParse(text, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out v)) { Value = v; _empty = false; return new GPMessage(); }
            return new GPMessage(esriGPMessageType.esriGPMessageTypeError, 1, "Not a valid value: " + text);
        }
    }
}
