// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IExtensionManagerAdmin.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IExtensionManagerAdmin
    {
        void AddExtension(UID extensionCLSID, ref object initializationData);
        void StartupExtensions(UID componentCategory, object jitCategory, object initializationData);
        void ShutdownExtensions();
    }
}
