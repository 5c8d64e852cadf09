// Stand-in for the host's type ESRI.ArcGIS.esriSystem.AoInitialize: no product licence is available here.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class AoInitialize : IAoInitialize
    {
        /// <summary>The host's licences cannot be had: every product answers "not licensed".</summary>
        public esriLicenseStatus IsProductCodeAvailable(esriLicenseProductCode productCode) { return esriLicenseStatus.esriLicenseNotLicensed; }
        /// <summary>No product can be initialized here: every product answers "not licensed".</summary>
        public esriLicenseStatus Initialize(esriLicenseProductCode productCode) { return esriLicenseStatus.esriLicenseNotLicensed; }
        /// <summary>Nothing was initialized, so there is nothing to shut down.</summary>
        public void Shutdown() { }
        /// <summary>No extension licence can be had here.</summary>
        public esriLicenseStatus IsExtensionCodeAvailable(esriLicenseProductCode productCode, esriLicenseExtensionCode extensionCode) { return esriLicenseStatus.esriLicenseNotLicensed; }
        public bool IsExtensionCheckedOut(esriLicenseExtensionCode extensionCode) { return false; }
        public esriLicenseStatus CheckOutExtension(esriLicenseExtensionCode extensionCode) { return esriLicenseStatus.esriLicenseNotLicensed; }
        public esriLicenseStatus CheckInExtension(esriLicenseExtensionCode extensionCode) { return esriLicenseStatus.esriLicenseNotInitialized; }
        /// <summary>No product was initialized: no product code (0).</summary>
        public esriLicenseProductCode InitializedProduct() { return 0; }
    }
}
