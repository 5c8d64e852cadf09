// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPMultiValueType: the data type of a list of values.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPMultiValueType : IGPDataType
    {
        IGPDataType MemberDataType { get; set; }
    }
}
