// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPStringType: the string data type (the class GPStringTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPStringType : GPStringTypeClass { }
}
