// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment.
using System;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.GeoAnalyst
{
    public interface IRasterAnalysisEnvironment
    {
        IWorkspace OutWorkspace { get; set; }
        IGeoDataset Mask { get; set; }
        ISpatialReference OutSpatialReference { get; set; }
        void SetExtent(esriRasterEnvSettingEnum envType, [System.Runtime.InteropServices.Optional] object extentProvider, [System.Runtime.InteropServices.Optional] object snapRasterData);
        void SetCellSize(esriRasterEnvSettingEnum envType, [System.Runtime.InteropServices.Optional] object cellSizeProvider);
        void GetCellSize(out esriRasterEnvSettingEnum envType, out double cellSize);
        string DefaultOutputRasterPrefix { get; set; }
        string DefaultOutputVectorPrefix { get; set; }
        esriRasterVerifyEnum VerifyType { get; set; }
        void GetExtent(out esriRasterEnvSettingEnum envType, out IEnvelope extent);
        void SetAsNewDefaultEnvironment();
        void RestoreToPreviousDefaultEnvironment();
        void Reset();
    }
}
