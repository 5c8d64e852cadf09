// Stand-in for the host's type ESRI.ArcGIS.esriSystem.esriLicenseExtensionCode.
namespace ESRI.ArcGIS.esriSystem
{
    public enum esriLicenseExtensionCode
    {
        esriLicenseExtensionCodeSpatialAnalyst = 10,
        esriLicenseExtensionCode3DAnalyst = 9
    }
}
