// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactoryClass.
using System;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    public class RasterWorkspaceFactoryClass : RasterWorkspaceFactory { }
}
