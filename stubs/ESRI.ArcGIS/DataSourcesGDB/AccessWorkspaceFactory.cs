// Stand-in for the host's type ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    /// <summary>Opens a personal geodatabase: here a folder (name.mdb) like a file geodatabase.</summary>
    [ProgId("esriDataSourcesGDB.AccessWorkspaceFactory")]
    public class AccessWorkspaceFactory : WorkspaceFactoryBase
    {
        public override string ProgID { get { return "esriDataSourcesGDB.AccessWorkspaceFactory"; } }
        public override esriWorkspaceType WorkspaceType { get { return esriWorkspaceType.esriLocalDatabaseWorkspace; } }
        public override string GetWorkspaceDescription(bool plural) { return plural ? "Personal Geodatabases" : "Personal Geodatabase"; }
    }
}
