// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.
namespace ESRI.ArcGIS.GeoAnalyst
{
    public enum esriRasterEnvSettingEnum
    {
        esriRasterEnvMinOf = 1,
        esriRasterEnvMaxOf = 2,
        esriRasterEnvValue = 3
    }
}
