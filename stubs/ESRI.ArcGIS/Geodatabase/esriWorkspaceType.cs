// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriWorkspaceType.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriWorkspaceType
    {
        esriFileSystemWorkspace = 0, esriLocalDatabaseWorkspace = 1, esriRemoteDatabaseWorkspace = 2
    }
}
