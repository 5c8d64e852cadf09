// Stand-in for the host's type ESRI.ArcGIS.esriSystem.esriRoundingOptionEnum.
namespace ESRI.ArcGIS.esriSystem
{
    public enum esriRoundingOptionEnum
    {
        esriRoundNumberOfDecimals = 0,
        esriRoundNumberOfSignificantDigits = 1
    }
}
