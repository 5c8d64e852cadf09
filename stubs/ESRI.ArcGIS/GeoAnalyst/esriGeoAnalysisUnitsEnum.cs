// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisUnitsEnum.
namespace ESRI.ArcGIS.GeoAnalyst
{
    public enum esriGeoAnalysisUnitsEnum
    {
        esriUnitsCells = 1,
        esriUnitsMap = 2
    }
}
