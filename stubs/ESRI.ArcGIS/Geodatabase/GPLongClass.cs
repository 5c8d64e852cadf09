// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLongClass: an integer value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLongClass : IGPLong
    {
        public int Value { get; set; }
        private bool _empty = true;
        public IGPDataType DataType { get { return new GPLongTypeClass(); } }
        public bool IsEmpty() { return _empty; }
        public void Empty() { _empty = true; Value = default(int); }
        public string GetAsText() { return _empty ? "" : Value.ToString(System.Globalization.CultureInfo.InvariantCulture); }
        public IGPMessage SetAsText(string text)
        {
            int v;
            if (int.TryParse(text, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out v)) { Value = v; _empty = false; return new GPMessage(); }
            return new GPMessage(esriGPMessageType.esriGPMessageTypeError, 1, "Not a valid value: " + text);
        }
    }
}
