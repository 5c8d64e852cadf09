// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPStringTypeClass: the string data type.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPStringTypeClass : IGPDataType
    {
    }
}
