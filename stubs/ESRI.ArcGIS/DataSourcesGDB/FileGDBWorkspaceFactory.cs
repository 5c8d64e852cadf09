// Stand-in for the host's type ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    /// <summary>Opens a file geodatabase: here a folder (name.gdb) of shapefiles, dBASE tables and feature dataset subfolders.</summary>
    [ProgId("esriDataSourcesGDB.FileGDBWorkspaceFactory")]
    public class FileGDBWorkspaceFactory : WorkspaceFactoryBase
    {
        public override string ProgID { get { return "esriDataSourcesGDB.FileGDBWorkspaceFactory"; } }
        public override esriWorkspaceType WorkspaceType { get { return esriWorkspaceType.esriLocalDatabaseWorkspace; } }
        public override string GetWorkspaceDescription(bool plural) { return plural ? "File Geodatabases" : "File Geodatabase"; }
    }
}
