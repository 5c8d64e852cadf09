// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisProps.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.GeoAnalyst
{
    public interface IRasterAnalysisProps
    {
        IRasterDataset RasterDataset { get; }
    }
}
