// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLinearUnit: a linear unit value (the class GPLinearUnitClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLinearUnit : GPLinearUnitClass { }
}
