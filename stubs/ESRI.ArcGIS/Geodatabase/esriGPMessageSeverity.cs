// Stand-in for the host's ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity.
namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriGPMessageSeverity
    {
        esriGPMessageSeverityInformative = 0,
        esriGPMessageSeverityWarning = 1,
        esriGPMessageSeverityError = 2
    }
}
