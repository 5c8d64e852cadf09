// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.PixelBlock.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    /// <summary>A block of pixels (one plane) as an array [column, row]: int for integer grids, float otherwise;
    /// the mask is 1 for a value and 0 for no data.</summary>
    public class PixelBlock : IPixelBlock3
    {
        private System.Array data;
        private byte[,] mask;
        private readonly bool integer;
        private readonly double noData;
        internal PixelBlock(int width, int height, bool integer, double noData)
        {
            this.integer = integer; this.noData = noData;
            // The array is only int or float, unlike ArcObjects, whose block array type follows
            // the raster's pixel type, such as byte for 8-bit unsigned.
            data = integer ? (System.Array)new int[width, height] : new float[width, height];
            mask = new byte[width, height];
        for (int x = 0; x < width; x++) for (int y = 0; y < height; y++) mask[x, y] = 1;
        }
        public int Width { get { return data.GetLength(0); } }
        public int Height { get { return data.GetLength(1); } }
        /// <summary>
        /// Every plane argument is ignored, unlike ArcObjects, where a pixel block has one plane
        /// per band.
        /// </summary>
        public int Planes { get { return 1; } }
        public object GetVal(int plane, int X, int Y) { return data.GetValue(X, Y); }
        public object SafeArray(int plane) { return data; }
        public void set_SafeArray(int plane, object value) { data = (System.Array)value; }
        [System.Runtime.CompilerServices.IndexerName("PixelData")]
        public object this[int plane] { get { return data; } set { data = (System.Array)value; } }
        public object get_PixelDataByRef(int plane) { return data; }
        public object Mask(int plane) { return mask; }
        public object get_Mask(int plane) { return mask; }
        internal void ReadFrom(AsciiGrid g, int col0, int row0)
        {
            for (int x = 0; x < Width; x++)
                for (int y = 0; y < Height; y++)
                {
                    int c = col0 + x, r = row0 + y;
                    double v = c < g.Columns && r < g.Rows && c >= 0 && r >= 0 ? g[c, r] : g.NoData;
                    bool valid = !g.IsNoData(v);
                    mask[x, y] = (byte)(valid ? 1 : 0);
                    if (integer) data.SetValue((int)Math.Round(v), x, y); else data.SetValue((float)v, x, y);
                }
        }
        internal void WriteTo(AsciiGrid g, int col0, int row0)
        {
            for (int x = 0; x < Width; x++)
                for (int y = 0; y < Height; y++)
                {
                    int c = col0 + x, r = row0 + y;
                    if (c < 0 || r < 0 || c >= g.Columns || r >= g.Rows) continue;
                    var v = data.GetValue(x, y);
                    g[c, r] = mask[x, y] == 0 ? g.NoData : Convert.ToDouble(v);
                }
        }
    }
}
