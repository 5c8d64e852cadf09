// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPBoolean: a boolean value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPBoolean : IGPBoolean
    {
        private bool _value;
        private bool _empty = true;
        public bool Value { get { return _value; } set { _value = value; _empty = false; } }
        public IGPDataType DataType { get { return new GPBooleanTypeClass(); } }
        public bool IsEmpty() { return _empty; }
        public void Empty() { _empty = true; _value = default(bool); }
        public string GetAsText() { return _empty ? "" : Value ? "true" : "false"; }
        public IGPMessage SetAsText(string text)
        {
            bool v;
            if (bool.TryParse(text, out v)) { Value = v; _empty = false; return new GPMessage(); }
            return new GPMessage(esriGPMessageType.esriGPMessageTypeError, 1, "Not a valid value: " + text);
        }
    }
}
