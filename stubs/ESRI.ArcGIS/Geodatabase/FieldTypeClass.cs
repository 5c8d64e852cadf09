// Stand-in for the host's ESRI.ArcGIS.Geodatabase.FieldTypeClass: the field data type.
namespace ESRI.ArcGIS.Geodatabase
{
    public class FieldTypeClass : IGPDataType
    {
    }
}
