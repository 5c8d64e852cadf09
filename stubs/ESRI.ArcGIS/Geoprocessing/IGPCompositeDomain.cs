// Stand-in for the host's IGPCompositeDomain: a list of domains (one a column of a value table, or all of which a value must meet).
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPCompositeDomain : IGPDomain
    {
        void AddDomain(IGPDomain domain);
        void ReplaceDomain(int index, IGPDomain domain);
        int DomainCount { get; }
    }
}
