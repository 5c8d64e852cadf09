// Stand-in for the host's type ESRI.ArcGIS.DataSourcesGDB.InMemoryWorkspaceFactoryClass.
using System;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    public class InMemoryWorkspaceFactoryClass : InMemoryWorkspaceFactory { }
}
