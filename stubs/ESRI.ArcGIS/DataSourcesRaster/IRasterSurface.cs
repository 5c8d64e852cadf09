// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.IRasterSurface.
using System;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    public interface IRasterSurface
    {
        IRasterBand RasterBand { get; set; }
    }
}
