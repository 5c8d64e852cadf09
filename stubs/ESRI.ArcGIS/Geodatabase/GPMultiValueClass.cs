// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPMultiValueClass: a list of values.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPMultiValueClass : IGPMultiValue
    {
        private readonly System.Collections.Generic.List<IGPValue> _values = new System.Collections.Generic.List<IGPValue>();
        public IGPDataType MemberDataType { get; set; }
        public int Count { get { return _values.Count; } }
        public IGPValue get_Value(int index) { return _values[index]; }
        public void AddValue(IGPValue value) { _values.Add(value); }
        public void Clear() { _values.Clear(); }
        public IGPDataType DataType { get { return new GPMultiValueTypeClass { MemberDataType = MemberDataType }; } }
        public bool IsEmpty() { return _values.Count == 0; }
        public void Empty() { _values.Clear(); }
        /// <summary>The members' texts joined by ";".</summary>
        public string GetAsText() { return string.Join(";", _values.ConvertAll(v => v.GetAsText())); }
        public IGPMessage SetAsText(string text)
        {
            _values.Clear();
            if (!string.IsNullOrEmpty(text))
                foreach (var s in text.Split(';'))
                {
                    IGPValue v = MemberDataType != null ? MemberDataType.CreateValue(s) : new ESRI.ArcGIS.Geoprocessing.GPString { Value = s };
                    _values.Add(v);
                }
            return new GPMessage();
        }
    }
}
