// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPFieldDomainClass: a field type domain (COM class name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPFieldDomainClass : GPFieldDomain
    {
    }
}
