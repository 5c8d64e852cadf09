// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPFieldDomain: a field type domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPFieldDomain : IGPFieldDomain
    {
    }
}
