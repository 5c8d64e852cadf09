// Stand-in for the host's type ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactoryClass.
using System;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    public class SdeWorkspaceFactoryClass : SdeWorkspaceFactory { }
}
