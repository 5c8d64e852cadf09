// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.RasterCursor.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    /// <summary>Walks a raster in blocks (one block of the whole raster when no size is given).</summary>
    public class RasterCursor : IRasterCursor
    {
        private readonly Raster raster;
        private readonly int bw, bh;
        private int col, row = -1;
        private PixelBlock block;
        internal RasterCursor(Raster raster, IPnt size)
        {
            this.raster = raster;
            bw = size == null || size.X <= 0 ? raster.Width : (int)size.X;
            bh = size == null || size.Y <= 0 ? raster.Height : (int)size.Y;
        }
        /// <summary>
        /// PixelBlock stays null until the first Next, which reads the first block; the ArcObjects
        /// cursor already holds it, so loops that read before Next fail here.
        /// </summary>
        public bool Next()
        {
            if (row < 0) { row = 0; col = 0; }
            else { col += bw; if (col >= raster.Width) { col = 0; row += bh; } }
            if (row >= raster.Height) return false;
            int w = Math.Min(bw, raster.Width - col), h = Math.Min(bh, raster.Height - row);
            block = (PixelBlock)raster.CreatePixelBlock(new Pnt { X = w, Y = h });
            raster.Read(TopLeft, block);
            return true;
        }
        public IPixelBlock PixelBlock { get { return block; } }
        public IPnt TopLeft { get { return new Pnt { X = col, Y = row }; } }
        public void Reset() { row = -1; }
    }
}
