// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.
namespace ESRI.ArcGIS.GeoAnalyst
{
    public enum esriGeoAnalysisStatisticsEnum
    {
        esriGeoAnalysisStatsMean = 0,
        esriGeoAnalysisStatsMajority = 1,
        esriGeoAnalysisStatsMaximum = 2,
        esriGeoAnalysisStatsMedian = 3,
        esriGeoAnalysisStatsMinimum = 4,
        esriGeoAnalysisStatsMinority = 5,
        esriGeoAnalysisStatsRange = 6,
        esriGeoAnalysisStatsStd = 7,
        esriGeoAnalysisStatsSum = 8,
        esriGeoAnalysisStatsVariety = 9,
        esriGeoAnalysisStatisticsMaximum = 2
    }
}
