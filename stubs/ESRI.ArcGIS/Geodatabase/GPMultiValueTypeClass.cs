// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPMultiValueTypeClass: the data type of a list of values.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPMultiValueTypeClass : IGPMultiValueType
    {
        public IGPDataType MemberDataType { get; set; }
        public string Name { get { return "GPMultiValueType"; } }
        public string DisplayName { get { return "Multiple Value"; } }
        public IGPValue CreateValue(string text) { var v = new GPMultiValueClass { MemberDataType = MemberDataType }; v.SetAsText(text); return v; }
    }
}
