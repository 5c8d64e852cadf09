// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass: the coded value domain (COM class name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPCodedValueDomainClass : GPCodedValueDomain
    {
    }
}
