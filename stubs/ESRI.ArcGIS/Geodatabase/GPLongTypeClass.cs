// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLongTypeClass: the integer data type.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLongTypeClass : IGPDataType
    {
    }
}
