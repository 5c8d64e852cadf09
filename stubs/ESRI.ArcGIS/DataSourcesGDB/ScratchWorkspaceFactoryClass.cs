// Stand-in for the host's type ESRI.ArcGIS.DataSourcesGDB.ScratchWorkspaceFactoryClass.
using System;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    public class ScratchWorkspaceFactoryClass : ScratchWorkspaceFactory { }
}
