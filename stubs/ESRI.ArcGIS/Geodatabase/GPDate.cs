// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDate: a date value (the class GPDateClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDate : GPDateClass { }
}
