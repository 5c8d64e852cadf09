// Stand-in for the host's type ESRI.ArcGIS.Analyst3D.RasterSurface: the surface of one raster band; an elevation
// is the value of the grid cell under the point (NaN outside the grid or on NoData).
using System;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Analyst3D
{
    [System.Runtime.InteropServices.ProgId("esri3DAnalyst.RasterSurface")]
    public class RasterSurface : IRasterSurface, ISurface
    {
        public IRasterBand RasterBand { get; set; }
        public double ZFactor { get; set; } = 1;
        public double GetElevation(IPoint point)
        {
            var ds = RasterBand == null ? null : RasterBand.RasterDataset as RasterDataset;
            if (ds == null || point == null) return double.NaN;
            var g = ds.Grid;
            int col = (int)Math.Floor((point.X - g.XLL) / g.CellSize);
            int row = g.Rows - 1 - (int)Math.Floor((point.Y - g.YLL) / g.CellSize);
            if (col < 0 || row < 0 || col >= g.Columns || row >= g.Rows) return double.NaN;
            double v = g[col, row];
            return g.IsNoData(v) ? double.NaN : v * ZFactor;
        }
        public void InterpolateShape(IGeometry fromShape, out IGeometry toShape)
        {
            throw new System.Runtime.InteropServices.COMException("Interpolating a shape on a surface is not available in this stand-in.");
        }
    }
}
