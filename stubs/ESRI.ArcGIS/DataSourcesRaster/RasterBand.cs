// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.RasterBand.
using System;
using System.Linq;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    /// <summary>The one band of a grid: statistics and raw pixel reading and writing.</summary>
    public class RasterBand : IRasterBand, IRawPixels, IRasterStatistics
    {
        private readonly RasterDataset dataset;
        internal RasterBand(RasterDataset dataset) { this.dataset = dataset; }
        private AsciiGrid G { get { return dataset.Grid; } }
        public IRasterDataset RasterDataset { get { return dataset; } }
        public IRasterStatistics Statistics { get { return this; } }
        public ITable AttributeTable { get; set; }
        public void ComputeStatsAndHist() { }
        /// <summary>
        /// Always reports statistics, computing them afresh from the grid on each read, so
        /// ComputeStatsAndHist and Recalculate do nothing; ArcObjects has statistics only after
        /// they are computed.
        /// </summary>
        public void HasStatistics(out bool hasStatistics) { hasStatistics = true; }
        public void HasTable(out bool hasTable) { hasTable = AttributeTable != null; }
        private double[] Valid { get { return G.Data.Where(v => !G.IsNoData(v)).ToArray(); } }
        public double Minimum { get { var v = Valid; return v.Length == 0 ? 0 : v.Min(); } }
        public double Maximum { get { var v = Valid; return v.Length == 0 ? 0 : v.Max(); } }
        public double Mean { get { var v = Valid; return v.Length == 0 ? 0 : v.Average(); } }
        public double StandardDeviation { get { var v = Valid; if (v.Length == 0) return 0; double m = v.Average(); return Math.Sqrt(v.Sum(x => (x - m) * (x - m)) / v.Length); } }
        public double Median { get { var v = Valid.OrderBy(x => x).ToArray(); return v.Length == 0 ? 0 : v[v.Length / 2]; } }
        public bool IsValid { get { return true; } }
        public void Recalculate() { }
        public IPixelBlock CreatePixelBlock(IPnt size) { return new PixelBlock((int)size.X, (int)size.Y, G.IsInteger, G.NoData); }
        public void Read(IPnt tlc, IPixelBlock block) { ((PixelBlock)block).ReadFrom(G, (int)tlc.X, (int)tlc.Y); }
        public void Write(IPnt tlc, IPixelBlock block) { ((PixelBlock)block).WriteTo(G, (int)tlc.X, (int)tlc.Y); dataset.Save(); }
        public object AcquireCache() { return null; }
        public void ReturnCache(object cache) { }
    }
}
