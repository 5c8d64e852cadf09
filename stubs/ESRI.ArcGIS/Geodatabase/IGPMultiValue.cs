// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPMultiValue: a list of values.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPMultiValue : IGPValue
    {
        IGPDataType MemberDataType { get; set; }
        int Count { get; }
        IGPValue get_Value(int index);
        void AddValue(IGPValue value);
        void Clear();
    }
}
