// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisPathEnum.
namespace ESRI.ArcGIS.GeoAnalyst
{
    public enum esriGeoAnalysisPathEnum
    {
        esriGeoAnalysisPathForEachCell = 0,
        esriGeoAnalysisPathForEachZone = 1,
        esriGeoAnalysisPathBestSingle = 2
    }
}
