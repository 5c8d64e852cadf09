// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPFileDomainClass: the file suffix domain (COM class name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPFileDomainClass : GPFileDomain
    {
    }
}
