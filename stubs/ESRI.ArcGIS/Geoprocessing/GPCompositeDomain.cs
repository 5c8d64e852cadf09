// Stand-in for the host's GPCompositeDomain: keeps its domains in order; a value is valid when every domain admits it.
using System.Collections.Generic;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPCompositeDomain : IGPCompositeDomain
    {
        public readonly List<IGPDomain> Domains = new List<IGPDomain>();
        public void AddDomain(IGPDomain domain) { Domains.Add(domain); }
        public void ReplaceDomain(int index, IGPDomain domain) { Domains[index] = domain; }
        public int DomainCount { get { return Domains.Count; } }
        public IGPMessage ValidateValue(IGPValue value)
        {
            if (value is IGPValueTable) return new GPMessage();
            foreach (var d in Domains)
            {
                var m = d == null ? null : d.ValidateValue(value);
                if (m != null && m.IsError()) return m;
            }
            return new GPMessage();
        }
    }
}
