// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.IRasterProps (declared in DataSourcesRaster by the host; 15 callers name it so).
using System;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    public interface IRasterProps
    {
        int Width { get; set; }
        int Height { get; set; }
        IPnt MeanCellSize();
        IEnvelope Extent { get; set; }
        ISpatialReference SpatialReference { get; set; }
        object NoDataValue { get; set; }
        rstPixelType PixelType { get; set; }
        bool IsInteger { get; }
    }
}
