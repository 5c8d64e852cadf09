// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPWorkspaceDomain: admits workspaces of the types added
// (a path ending .gdb or .mdb is a local database, .sde a remote one, any other a folder of files).
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPWorkspaceDomain : IGPWorkspaceDomain
    {
        public readonly System.Collections.Generic.List<esriWorkspaceType> Types = new System.Collections.Generic.List<esriWorkspaceType>();
        public void AddType(esriWorkspaceType type) { Types.Add(type); }
        public IGPMessage ValidateValue(IGPValue value)
        {
            string path = (value == null ? "" : value.GetAsText()).TrimEnd('\\', '/');
            string ext = System.IO.Path.GetExtension(path).ToLowerInvariant();
            var type = ext == ".gdb" || ext == ".mdb" ? esriWorkspaceType.esriLocalDatabaseWorkspace
                     : ext == ".sde" ? esriWorkspaceType.esriRemoteDatabaseWorkspace : esriWorkspaceType.esriFileSystemWorkspace;
            if (path == "" || Types.Count == 0 || Types.Contains(type)) return new GPMessage();
            return new GPMessage(esriGPMessageType.esriGPMessageTypeError, 1, "Workspace type is not one of: " + string.Join(", ", Types));
        }
    }
}
