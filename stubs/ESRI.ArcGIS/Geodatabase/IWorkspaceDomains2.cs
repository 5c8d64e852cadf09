// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IWorkspaceDomains2: the domains of a workspace (callers use IWorkspaceDomains' members).
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IWorkspaceDomains2 : IWorkspaceDomains
    {
    }
}
