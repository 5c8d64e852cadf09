// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPFeatureClassDomainClass: a feature type domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPFeatureClassDomainClass : IGPFeatureClassDomain
    {
    }
}
