// Stand-in for the host's type ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass.
using System;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    public class AccessWorkspaceFactoryClass : AccessWorkspaceFactory { }
}
