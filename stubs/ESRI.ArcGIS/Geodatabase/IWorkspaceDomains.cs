// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IWorkspaceDomains.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IWorkspaceDomains
    {
        IEnumDomain Domains { get; }
        IDomain DomainByName(string domainName);
        IDomain get_DomainByName(string domainName);
        int AddDomain(IDomain domain);
        void DeleteDomain(string domainName);
        bool CanDeleteDomain(string domainName);
    }
}
