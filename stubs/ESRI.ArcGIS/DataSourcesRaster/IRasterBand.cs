// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.IRasterBand.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    public interface IRasterBand
    {
        IRasterDataset RasterDataset { get; }
        IRasterStatistics Statistics { get; }
        ITable AttributeTable { get; set; }
        void ComputeStatsAndHist();
        void HasStatistics(out bool hasStatistics);
        void HasTable(out bool hasTable);
    }
}
