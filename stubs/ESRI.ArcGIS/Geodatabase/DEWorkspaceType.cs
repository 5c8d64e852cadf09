// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DEWorkspaceType: the workspace data type (its values are workspace paths).
namespace ESRI.ArcGIS.Geodatabase
{
    public class DEWorkspaceType : IGPDataType
    {
        public virtual string Name { get { return "DEWorkspaceType"; } }
        public virtual string DisplayName { get { return "Workspace"; } }
        public virtual IGPValue CreateValue(string text) { IGPValue v = new DEWorkspace(); v.SetAsText(text); return v; }
    }
}
