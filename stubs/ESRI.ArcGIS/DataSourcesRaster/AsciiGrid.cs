// Helper of the stand-in (not a host type): reading and writing ESRI ASCII grid files.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    /// <summary>An ESRI ASCII grid: columns, rows, lower left corner, cell size, no-data value and the values (top row first).</summary>
    public class AsciiGrid
    {
        public int Columns, Rows;
        public double XLL, YLL, CellSize = 1, NoData = -9999;
        public bool IsInteger;
        public double[] Data;
        public AsciiGrid() { }
        internal AsciiGrid(int columns, int rows, double xll, double yll, double cellSize, rstPixelType type)
        {
            Columns = columns; Rows = rows; XLL = xll; YLL = yll; CellSize = cellSize;
            IsInteger = type != rstPixelType.PT_FLOAT && type != rstPixelType.PT_DOUBLE;
            Data = Enumerable.Repeat(NoData, columns * rows).ToArray();
        }
        public double this[int col, int row] { get { return Data[row * Columns + col]; } set { Data[row * Columns + col] = value; } }
        public bool IsNoData(double v) { return double.IsNaN(v) || v == NoData; }
        public static AsciiGrid Load(string path)
        {
            var g = new AsciiGrid();
            var tokens = File.ReadAllText(path).Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
            int i = 0; bool center = false; double xc = double.NaN, yc = double.NaN;
            while (i + 1 < tokens.Length && char.IsLetter(tokens[i][0]))
            {
                string key = tokens[i].ToLowerInvariant(); double v = double.Parse(tokens[i + 1], CultureInfo.InvariantCulture);
                switch (key)
                {
                    case "ncols": g.Columns = (int)v; break;
                    case "nrows": g.Rows = (int)v; break;
                    case "xllcorner": g.XLL = v; break;
                    case "yllcorner": g.YLL = v; break;
                    case "xllcenter": xc = v; center = true; break;
                    case "yllcenter": yc = v; center = true; break;
                    case "cellsize": case "dx": g.CellSize = v; break;
                    case "nodata_value": g.NoData = v; break;
                }
                i += 2;
            }
            // xllcenter and yllcenter mark the centre of the lower left cell, so half a cell is
            // taken off: a centre of 10.5 with cell size 1 gives a corner of 10.
            if (center) { g.XLL = xc - g.CellSize / 2; g.YLL = yc - g.CellSize / 2; }
            int n = g.Columns * g.Rows;
            if (tokens.Length - i < n) throw new COMException("The grid " + path + " has fewer values than its rows and columns.");
            g.Data = new double[n];
            g.IsInteger = true;
            for (int k = 0; k < n; k++)
            {
                var t = tokens[i + k];
                g.Data[k] = double.Parse(t, CultureInfo.InvariantCulture);
                if (t.IndexOfAny(new[] { '.', 'e', 'E' }) >= 0) g.IsInteger = false;
            }
            return g;
        }
        public void Save(string path)
        {
            var sb = new StringBuilder();
            var ci = CultureInfo.InvariantCulture;
            sb.Append("ncols ").Append(Columns).Append('\n').Append("nrows ").Append(Rows).Append('\n');
            sb.Append("xllcorner ").Append(XLL.ToString("R", ci)).Append('\n').Append("yllcorner ").Append(YLL.ToString("R", ci)).Append('\n');
            sb.Append("cellsize ").Append(CellSize.ToString("R", ci)).Append('\n').Append("NODATA_value ").Append(Format(NoData)).Append('\n');
            for (int r = 0; r < Rows; r++)
            {
                for (int c = 0; c < Columns; c++) { if (c > 0) sb.Append(' '); sb.Append(Format(this[c, r])); }
                sb.Append('\n');
            }
            File.WriteAllText(path, sb.ToString());
        }
        private string Format(double v)
        {
            if (IsInteger) return Math.Round(v).ToString(CultureInfo.InvariantCulture);
            var s = v.ToString("R", CultureInfo.InvariantCulture);
            return s.IndexOfAny(new[] { '.', 'E', 'e' }) >= 0 ? s : s + ".0";
        }
    }
}
