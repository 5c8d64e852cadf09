// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDoubleClass: a double value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDoubleClass : IGPDouble
    {
        public double Value { get; set; }
        private bool _empty = true;
        public IGPDataType DataType { get { return new GPDoubleTypeClass(); } }
        public bool IsEmpty() { return _empty; }
        public void Empty() { _empty = true; Value = default(double); }
        public string GetAsText() { return _empty ? "" : Value.ToString(System.Globalization.CultureInfo.InvariantCulture); }
        public IGPMessage SetAsText(string text)
        {
            double v;
            if (double.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out v)) { Value = v; _empty = false; return new GPMessage(); }
            return new GPMessage(esriGPMessageType.esriGPMessageTypeError, 1, "Not a valid value: " + text);
        }
    }
}
