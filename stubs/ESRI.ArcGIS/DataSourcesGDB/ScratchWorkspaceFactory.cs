// Stand-in for the host's type ESRI.ArcGIS.DataSourcesGDB.ScratchWorkspaceFactory.
using System;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    /// <summary>Gives a scratch geodatabase: here a folder scratch.gdb under the temporary folder.</summary>
    [ProgId("esriDataSourcesGDB.ScratchWorkspaceFactory")]
    [System.Runtime.InteropServices.Guid("06DC8E4C-951C-11D2-AE75-080009EC732A")]
    public class ScratchWorkspaceFactory : WorkspaceFactoryBase, IScratchWorkspaceFactory
    {
        public override string ProgID { get { return "esriDataSourcesGDB.ScratchWorkspaceFactory"; } }
        public override esriWorkspaceType WorkspaceType { get { return esriWorkspaceType.esriLocalDatabaseWorkspace; } }
        public override string GetWorkspaceDescription(bool plural) { return plural ? "Scratch Workspaces" : "Scratch Workspace"; }
        public IWorkspace DefaultScratchWorkspace
        {
            get
            {
                var path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "scratch.gdb");
                Directory.CreateDirectory(path);
                return OpenFromFile(path, 0);
            }
        }
        public IWorkspace CreateNewScratchWorkspace()
        {
            var path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "scratch_" + Guid.NewGuid().ToString("N") + ".gdb");
            Directory.CreateDirectory(path);
            return OpenFromFile(path, 0);
        }
    }
}
