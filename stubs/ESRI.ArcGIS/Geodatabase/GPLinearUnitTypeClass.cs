// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLinearUnitTypeClass: the linear unit data type.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLinearUnitTypeClass : IGPDataType
    {
    }
}
