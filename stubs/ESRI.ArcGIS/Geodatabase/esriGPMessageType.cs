// Stand-in for the host's ESRI.ArcGIS.Geodatabase.esriGPMessageType.
namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriGPMessageType
    {
        esriGPMessageTypeEmpty = 0,
        esriGPMessageTypeInformative = 1,
        esriGPMessageTypeWarning = 2,
        esriGPMessageTypeError = 3,
        esriGPMessageTypeAbort = 4
    }
}
