// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPBooleanTypeClass: the boolean data type.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPBooleanTypeClass : IGPDataType
    {
    }
}
