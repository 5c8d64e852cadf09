// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPBoolean: a boolean value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPBoolean : IGPBoolean
    {
        public bool Value { get; set; }
        private bool _empty = true;
        public IGPDataType DataType { get { return new GPBooleanTypeClass(); } }
        public bool IsEmpty() { return _empty; }
        public void Empty() { _empty = true; Value = default(bool); }
        public string GetAsText() { return _empty ? "" : Value ? "true" : "false"; }
        public IGPMessage SetAsText(string text)
        {
            bool v;
            if (bool.TryParse(text, out v)) { Value = v; _empty = false; return new GPMessage(); }
            return new GPMessage(esriGPMessageType.esriGPMessageTypeError, 1, "Not a valid value: " + text);
        }
    }
}
