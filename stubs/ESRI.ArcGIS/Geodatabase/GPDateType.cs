// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDateType: the date data type (the class GPDateTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDateType : GPDateTypeClass { }
}
