// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.RasterAnalysis.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.GeoAnalyst
{
    /// <summary>The raster analysis environment: output workspace, mask, extent, cell size and the rest kept as set.
    /// The operation classes of the analysis extensions build on it and fail: their licence is not available here.</summary>
    [ProgId("esriGeoAnalyst.RasterAnalysis")]
    public class RasterAnalysis : IRasterAnalysisEnvironment
    {
        private static RasterAnalysis defaults = new RasterAnalysis(false);
        private static readonly Stack<RasterAnalysis> saved = new Stack<RasterAnalysis>();
        public RasterAnalysis() : this(true) { }
        private RasterAnalysis(bool fromDefault) { if (fromDefault && defaults != null) CopyFrom(defaults); }
        private void CopyFrom(RasterAnalysis o)
        {
            OutWorkspace = o.OutWorkspace; Mask = o.Mask; OutSpatialReference = o.OutSpatialReference;
            DefaultOutputRasterPrefix = o.DefaultOutputRasterPrefix; DefaultOutputVectorPrefix = o.DefaultOutputVectorPrefix;
            VerifyType = o.VerifyType; extentType = o.extentType; extent = o.extent; cellType = o.cellType; cellSize = o.cellSize;
        }
        /// <summary>The error every analysis operation gives.</summary>
        public static COMException NotAvailable()
        {
            return new COMException("The Spatial Analyst extension is not available: no licence for it here.", unchecked((int)0x80040213));
        }
        public IWorkspace OutWorkspace { get; set; }
        public IGeoDataset Mask { get; set; }
        public ISpatialReference OutSpatialReference { get; set; }
        public string DefaultOutputRasterPrefix { get; set; } = "";
        public string DefaultOutputVectorPrefix { get; set; } = "";
        public esriRasterVerifyEnum VerifyType { get; set; } = esriRasterVerifyEnum.esriRasterVerifyOn;
        private esriRasterEnvSettingEnum extentType = esriRasterEnvSettingEnum.esriRasterEnvMaxOf, cellType = esriRasterEnvSettingEnum.esriRasterEnvMaxOf;
        private IEnvelope extent;
        private double cellSize;
        /// <summary>
        /// snapRasterData is ignored, so the extent is not aligned to that raster's cells as it is
        /// in the host.
        /// </summary>
        public void SetExtent(esriRasterEnvSettingEnum envType, [Optional] object extentProvider, [Optional] object snapRasterData)
        {
            extentType = envType;
            if (extentProvider is IEnvelope e) extent = e;
            else if (extentProvider is IGeoDataset g) extent = g.Extent;
        }
        public void GetExtent(out esriRasterEnvSettingEnum envType, out IEnvelope extent) { envType = extentType; extent = this.extent; }
        public void SetCellSize(esriRasterEnvSettingEnum envType, [Optional] object cellSizeProvider)
        {
            cellType = envType;
            if (cellSizeProvider is ESRI.ArcGIS.DataSourcesRaster.Raster r) cellSize = r.MeanCellSize().X;
            else if (cellSizeProvider is IRasterDataset d) cellSize = ((ESRI.ArcGIS.DataSourcesRaster.Raster)d.CreateDefaultRaster()).MeanCellSize().X;
            else if (cellSizeProvider != null && !(cellSizeProvider is System.Reflection.Missing)) cellSize = Convert.ToDouble(cellSizeProvider);
        }
        public void GetCellSize(out esriRasterEnvSettingEnum envType, out double cellSize) { envType = cellType; cellSize = this.cellSize; }
        public void SetAsNewDefaultEnvironment() { saved.Push(defaults); defaults = new RasterAnalysis(false); defaults.CopyFrom(this); }
        public void RestoreToPreviousDefaultEnvironment() { if (saved.Count > 0) defaults = saved.Pop(); }
        public void Reset() { CopyFrom(new RasterAnalysis(false)); }
    }
}
