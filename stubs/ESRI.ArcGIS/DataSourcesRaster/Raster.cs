// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.Raster.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    /// <summary>A raster of a dataset: reads and writes its grid by pixel blocks (plane 0), writing the file on each write.</summary>
    public class Raster : IRaster, IRaster2, IRasterProps, IRasterBandCollection, IRasterEdit, IGeoDataset, ISaveAs
    {
        internal readonly RasterDataset Dataset;
        internal Raster(RasterDataset dataset) { Dataset = dataset; }
        private AsciiGrid G { get { return Dataset.Grid; } }
        // IRasterProps.
        public int Width { get { return G.Columns; } set { } }
        /// <summary>
        /// Setting Width, Height or Extent does nothing here, unlike ArcObjects, where these
        /// setters change the extent and cell count the raster is read at.
        /// </summary>
        public int Height { get { return G.Rows; } set { } }
        public IPnt MeanCellSize() { return new Pnt { X = G.CellSize, Y = G.CellSize }; }
        public IEnvelope Extent { get { return Dataset.Extent; } set { } }
        public ISpatialReference SpatialReference { get { return Dataset.SR; } set { Dataset.SR = value; } }
        public object NoDataValue { get { return G.IsInteger ? (object)(int)G.NoData : (float)G.NoData; } set { if (value != null) G.NoData = Convert.ToDouble(value is System.Array a ? a.GetValue(0) : value); } }
        /// <summary>
        /// Reports only PT_LONG or PT_FLOAT, so setting PT_UCHAR reads back as PT_LONG, unlike
        /// ArcObjects, which keeps the pixel type that was set.
        /// </summary>
        public rstPixelType PixelType { get { return G.IsInteger ? rstPixelType.PT_LONG : rstPixelType.PT_FLOAT; } set { G.IsInteger = value != rstPixelType.PT_FLOAT && value != rstPixelType.PT_DOUBLE; } }
        public bool IsInteger { get { return G.IsInteger; } }
        public rstResamplingTypes ResampleMethod { get; set; }
        // IRaster, IRaster2.
        public IRasterDataset RasterDataset { get { return Dataset; } }
        public ITable AttributeTable { get { return null; } }
        public IRasterCursor CreateCursor() { return new RasterCursor(this, null); }
        public IRasterCursor CreateCursorEx(IPnt pixelBlockSize) { return new RasterCursor(this, pixelBlockSize); }
        public IPixelBlock CreatePixelBlock(IPnt size) { return new PixelBlock((int)size.X, (int)size.Y, G.IsInteger, G.NoData); }
        public void Read(IPnt tlc, IPixelBlock block) { ((PixelBlock)block).ReadFrom(G, (int)tlc.X, (int)tlc.Y); }
        public object GetPixelValue(int iBand, int iColumn, int iRow)
        {
            if (iColumn < 0 || iRow < 0 || iColumn >= G.Columns || iRow >= G.Rows) return null;
            double v = G[iColumn, iRow];
            if (G.IsNoData(v)) return null;
            return G.IsInteger ? (object)(int)v : (float)v;
        }
        public void MapToPixel(double xMap, double yMap, out int pColumn, out int pRow) { pColumn = ToPixelColumn(xMap); pRow = ToPixelRow(yMap); }
        public void PixelToMap(int iColumn, int iRow, out double pX, out double pY) { pX = ToMapX(iColumn); pY = ToMapY(iRow); }
        public int ToPixelColumn(double xMap) { return (int)Math.Floor((xMap - G.XLL) / G.CellSize); }
        public int ToPixelRow(double yMap) { return (int)Math.Floor((G.YLL + G.Rows * G.CellSize - yMap) / G.CellSize); }
        public double ToMapX(int iColumn) { return G.XLL + (iColumn + 0.5) * G.CellSize; }
        public double ToMapY(int iRow) { return G.YLL + (G.Rows - iRow - 0.5) * G.CellSize; }
        // IRasterEdit.
        public bool CanEdit() { return true; }
        public void Write(IPnt tlc, IPixelBlock block) { ((PixelBlock)block).WriteTo(G, (int)tlc.X, (int)tlc.Y); Dataset.Save(); }
        public void Refresh() { }
        // IRasterBandCollection.
        public int Count { get { return 1; } }
        public IRasterBand Item(int index) { return new RasterBand(Dataset); }
        public IRasterBand get_Item(int index) { return Item(index); }
        public IDataset SaveAs(string name, IWorkspace workspace, string format) { return Dataset.SaveAs(name, workspace, format); }
        public bool CanSaveAs(string format) { return true; }
    }
}
