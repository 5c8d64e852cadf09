// Stand-in for the host's type ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass.
using System;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    public class FileGDBWorkspaceFactoryClass : FileGDBWorkspaceFactory { }
}
