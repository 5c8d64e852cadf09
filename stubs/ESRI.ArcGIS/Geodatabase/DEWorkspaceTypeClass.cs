// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DEWorkspaceTypeClass: the workspace data type (COM class name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class DEWorkspaceTypeClass : DEWorkspaceType
    {
    }
}
