// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisSlopeEnum.
namespace ESRI.ArcGIS.GeoAnalyst
{
    public enum esriGeoAnalysisSlopeEnum
    {
        esriGeoAnalysisSlopeDegrees = 1,
        esriGeoAnalysisSlopePercentrise = 2
    }
}
