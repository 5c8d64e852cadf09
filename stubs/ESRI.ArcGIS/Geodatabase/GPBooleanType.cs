// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPBooleanType: the boolean data type (the class GPBooleanTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPBooleanType : GPBooleanTypeClass { }
}
