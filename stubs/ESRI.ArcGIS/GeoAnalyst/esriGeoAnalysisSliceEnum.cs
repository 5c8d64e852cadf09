// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisSliceEnum.
namespace ESRI.ArcGIS.GeoAnalyst
{
    public enum esriGeoAnalysisSliceEnum
    {
        esriGeoAnalysisSliceEqualArea = 0,
        esriGeoAnalysisSliceEqualInterval = 1
    }
}
