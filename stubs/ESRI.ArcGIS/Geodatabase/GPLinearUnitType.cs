// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLinearUnitType: the linear unit data type (the class GPLinearUnitTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLinearUnitType : GPLinearUnitTypeClass { }
}
