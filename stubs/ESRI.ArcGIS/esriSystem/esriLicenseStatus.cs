// Stand-in for the host's type ESRI.ArcGIS.esriSystem.esriLicenseStatus.
namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>
    /// Codes step by ten from 10 to 80, so zero names no status.
    /// </summary>
    public enum esriLicenseStatus
    {
        esriLicenseAvailable = 10,
        esriLicenseNotLicensed = 20,
        esriLicenseUnavailable = 30,
        esriLicenseFailure = 40,
        esriLicenseAlreadyInitialized = 50,
        esriLicenseNotInitialized = 60,
        esriLicenseCheckedOut = 70,
        esriLicenseCheckedIn = 80
    }
}
