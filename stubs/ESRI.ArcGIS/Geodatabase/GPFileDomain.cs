// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPFileDomain: a file suffix domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPFileDomain : IGPFileDomain
    {
    }
}
