// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPFileDomain: a file suffix domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPFileDomain : IGPDomain
    {
        void AddType(string fileSuffix);
    }
}
