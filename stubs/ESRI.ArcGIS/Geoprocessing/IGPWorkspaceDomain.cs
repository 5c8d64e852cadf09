// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPWorkspaceDomain: a domain admitting workspaces of the types added.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPWorkspaceDomain : ESRI.ArcGIS.Geodatabase.IGPDomain
    {
        void AddType(ESRI.ArcGIS.Geodatabase.esriWorkspaceType type);
    }
}
