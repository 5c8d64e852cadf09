// Stand-in for the host's type ESRI.ArcGIS.DataSourcesFile.ArcInfoWorkspaceFactoryClass.
using System;

namespace ESRI.ArcGIS.DataSourcesFile
{
    public class ArcInfoWorkspaceFactoryClass : ArcInfoWorkspaceFactory { }
}
