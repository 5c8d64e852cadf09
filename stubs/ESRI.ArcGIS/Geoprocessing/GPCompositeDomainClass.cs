// Stand-in for the host's GPCompositeDomainClass: a list of domains (COM class name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPCompositeDomainClass : GPCompositeDomain
    {
    }
}
