// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPNumericDomainClass: a numeric range domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPNumericDomainClass : IGPNumericDomain
    {
    }
}
