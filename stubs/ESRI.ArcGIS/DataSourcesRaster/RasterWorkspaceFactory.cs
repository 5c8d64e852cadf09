// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    /// <summary>Opens a folder of rasters (ESRI ASCII grids, .asc).</summary>
    [ProgId("esriDataSourcesRaster.RasterWorkspaceFactory")]
    public class RasterWorkspaceFactory : WorkspaceFactoryBase
    {
        public override string ProgID { get { return "esriDataSourcesRaster.RasterWorkspaceFactory"; } }
        public override string GetWorkspaceDescription(bool plural) { return plural ? "Raster Workspaces" : "Raster Workspace"; }
    }
}
