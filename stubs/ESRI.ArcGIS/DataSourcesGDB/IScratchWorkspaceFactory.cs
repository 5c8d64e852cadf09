// Stand-in for the host's type ESRI.ArcGIS.DataSourcesGDB.IScratchWorkspaceFactory.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    public interface IScratchWorkspaceFactory
    {
        IWorkspace DefaultScratchWorkspace { get; }
        IWorkspace CreateNewScratchWorkspace();
    }
}
