// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPWorkspaceDomainClass: the workspace domain (COM class name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPWorkspaceDomainClass : GPWorkspaceDomain
    {
    }
}
