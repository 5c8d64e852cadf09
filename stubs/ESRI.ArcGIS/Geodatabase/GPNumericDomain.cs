// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPNumericDomain: a numeric range domain (the class GPNumericDomainClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPNumericDomain : GPNumericDomainClass { }
}
