// Stand-in for the host's ESRI.ArcGIS.Geodatabase.FieldType: the field data type (the class FieldTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class FieldType : FieldTypeClass { }
}
