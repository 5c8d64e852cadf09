// Stand-in for the host's type ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesFile
{
    /// <summary>Opens a folder of shapefiles and dBASE tables.</summary>
    [ProgId("esriDataSourcesFile.ShapefileWorkspaceFactory")]
    public class ShapefileWorkspaceFactory : WorkspaceFactoryBase
    {
        public override string ProgID { get { return "esriDataSourcesFile.ShapefileWorkspaceFactory"; } }
        public override string GetWorkspaceDescription(bool plural) { return plural ? "Shapefile Workspaces" : "Shapefile Workspace"; }
    }
}
