// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLinearUnitClass: a linear unit value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLinearUnitClass : IGPLinearUnit
    {
    }
}
