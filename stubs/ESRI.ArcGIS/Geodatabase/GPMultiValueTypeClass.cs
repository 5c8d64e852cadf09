// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPMultiValueTypeClass: the data type of a list of values.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPMultiValueTypeClass : IGPMultiValueType
    {
    }
}
