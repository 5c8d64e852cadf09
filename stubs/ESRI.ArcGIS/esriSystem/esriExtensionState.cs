// Stand-in for the host's ESRI.ArcGIS.esriSystem.esriExtensionState.
namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>
    /// Aliases share values 1 and 4, so they compare equal.
    /// </summary>
    public enum esriExtensionState
    {
        esriESEnabled = 1,
        esriESDisabled = 2,
        esriESUnavailable = 4,
        esriESRIExtensionStateEnabled = 1,
        esriESRIExtensionStateUnavailable = 4,
    }
}
