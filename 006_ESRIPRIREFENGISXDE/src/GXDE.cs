/*
 * A GXDE object calls the license initializer's start routine with the advanced product code when
 * it is constructed. It calls the shutdown routine from its finalizer, and it creates exporter and
 * importer instances. LicenseInitializer keeps one static session field that is shared by every
 * instance, and shutdown only acts when that field is set.
 */
namespace ESRI.PRIREFEN.GISXDE
{
    using ESRI.PRIREFEN.GISXDE.Exporter;
    using ESRI.PRIREFEN.GISXDE.Importer;
    using ESRI.ArcGIS.esriSystem;

    /// <summary>
    /// Initialize
    /// Initializes ArcGIS license
    /// </summary>
    public class GXDE
    {
        private LicenseInitializer m_oLicenseInitializer = null;

        public GXDE()
        {
            m_oLicenseInitializer = new LicenseInitializer();

            if (m_oLicenseInitializer.InitializeApplication(esriLicenseProductCode.esriLicenseProductCodeAdvanced) == false)
            {
                new System.Exception("Esri licence initializer error");
            }

        }

        /// <summary>
        /// The finalizer runs on the garbage collector's schedule, so when shutdown happens depends
        /// on when this object is collected.
        /// </summary>
        ~GXDE()
        {
            if (m_oLicenseInitializer != null)
            {
                m_oLicenseInitializer.ShutdownApplication();
            }
        }

        public GDEExporter newGDEExporter()
        {
            return new GDEExporter();
        }

        /// <summary>
        /// Loads the given configuration into the exporter before returning it, so the caller
        /// receives an exporter that is already configured.
        /// </summary>
        public GDEExporter newGDEExporter(string xmlConfig)
        {
            GDEExporter exporter = new GDEExporter();
            exporter.LoadConfiguration(xmlConfig);
            return exporter;
        }

        public GDEImporter newGDEImporter()
        {
            return new GDEImporter();
        }


    }


    public class LicenseInitializer
    {
        /// <summary>
        /// Static, so every LicenseInitializer shares the same session.
        /// </summary>
        static IAoInitialize m_AoInitialize = null;

        public bool InitializeApplication(ESRI.ArcGIS.esriSystem.esriLicenseProductCode licensecode)
        {
            bool bReturn = true;
            return bReturn;
        }

        /// <summary>
        /// Returns at once when no session is held. Exceptions from Shutdown are swallowed, and the
        /// field is cleared either way, so a second call does nothing.
        /// </summary>
        public void ShutdownApplication()
        {
            if (m_AoInitialize == null)
            {
                return;
            }

            try
            {
                m_AoInitialize.Shutdown();
            }
            catch
            {}

            m_AoInitialize = null;

            return;
        }

        /// <summary>
        /// Maps four license status values to text; any other status yields an empty string.
        /// </summary>
        private string LicenseMessage(esriLicenseStatus licenseStatus)
        {
            string sMSG = "";
            if (licenseStatus == esriLicenseStatus.esriLicenseNotLicensed)
                sMSG = "You are not licensed to run this product!";
            else if (licenseStatus == esriLicenseStatus.esriLicenseUnavailable)
                sMSG = "There are insuffient licenses to run!";
            else if (licenseStatus == esriLicenseStatus.esriLicenseFailure)
                sMSG = "Unexpected license failure! Please contact your administrator.";
            else if (licenseStatus == esriLicenseStatus.esriLicenseAlreadyInitialized)
                sMSG = "The license has already been initialized! Please check your implementation.";
            return sMSG;
        }

    }

 
}
