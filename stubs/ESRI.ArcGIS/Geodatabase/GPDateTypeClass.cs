// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDateTypeClass: the date data type.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDateTypeClass : IGPDataType
    {
    }
}
