// Stand-in for the host's type ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactory.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    /// <summary>There is no database server here: it opens a folder that a connection property names, else it fails plainly.</summary>
    [ProgId("esriDataSourcesGDB.SdeWorkspaceFactory")]
    public class SdeWorkspaceFactory : WorkspaceFactoryBase
    {
        public override string ProgID { get { return "esriDataSourcesGDB.SdeWorkspaceFactory"; } }
        public override esriWorkspaceType WorkspaceType { get { return esriWorkspaceType.esriRemoteDatabaseWorkspace; } }
        public override string GetWorkspaceDescription(bool plural) { return plural ? "Spatial Database Connections" : "Spatial Database Connection"; }
    }
}
