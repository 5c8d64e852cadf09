// Stand-in for the host's type ESRI.ArcGIS.DataSourcesFile.ArcInfoWorkspaceFactory.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesFile
{
    /// <summary>Opens a folder (a coverage workspace here holds shapefiles like any folder).</summary>
    [ProgId("esriDataSourcesFile.ArcInfoWorkspaceFactory")]
    [System.Runtime.InteropServices.Guid("1D887452-D9F2-11D1-AA81-00C04FA33A15")]
    public class ArcInfoWorkspaceFactory : WorkspaceFactoryBase
    {
        public override string ProgID { get { return "esriDataSourcesFile.ArcInfoWorkspaceFactory"; } }
        public override string GetWorkspaceDescription(bool plural) { return plural ? "ArcInfo Workspaces" : "ArcInfo Workspace"; }
    }
}
