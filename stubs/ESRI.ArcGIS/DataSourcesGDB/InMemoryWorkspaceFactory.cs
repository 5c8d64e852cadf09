// Stand-in for the host's type ESRI.ArcGIS.DataSourcesGDB.InMemoryWorkspaceFactory.
using System;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    /// <summary>Creates a scratch geodatabase: here a new folder under the temporary folder.</summary>
    [ProgId("esriDataSourcesGDB.InMemoryWorkspaceFactory")]
    [System.Runtime.InteropServices.Guid("7F2BC55C-B902-43D0-A566-AA47EA9FDA2C")]
    public class InMemoryWorkspaceFactory : WorkspaceFactoryBase
    {
        public override string ProgID { get { return "esriDataSourcesGDB.InMemoryWorkspaceFactory"; } }
        public override esriWorkspaceType WorkspaceType { get { return esriWorkspaceType.esriLocalDatabaseWorkspace; } }
        public override string GetWorkspaceDescription(bool plural) { return plural ? "In Memory Workspaces" : "In Memory Workspace"; }
        protected override string NewFolder(string parentDirectory, string name)
        {
            // Ignores parentDirectory and makes a new temporary disk folder, unlike ArcObjects,
            // which holds the workspace in memory.
            return System.IO.Path.Combine(System.IO.Path.GetTempPath(), "inmemory_" + Guid.NewGuid().ToString("N"), string.IsNullOrEmpty(name) ? "memory" : name);
        }
    }
}
