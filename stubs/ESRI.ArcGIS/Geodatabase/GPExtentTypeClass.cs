// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPExtentTypeClass: the extent data type.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPExtentTypeClass : IGPDataType
    {
    }
}
