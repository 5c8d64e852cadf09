// Stand-in for the host's type ESRI.ArcGIS.esriSystem.ExtensionManager.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>The stand-alone extension manager: it keeps the extensions added; none of them can be enabled here.</summary>
    [ProgId("esriSystem.ExtensionManager")]
    public class ExtensionManager : IExtensionManager, IExtensionManagerAdmin
    {
        private readonly List<LicensedExtension> items = new List<LicensedExtension>();
        public int ExtensionCount { get { return items.Count; } }
        public void AddExtension(UID extensionCLSID, [Optional] ref object initializationData)
        {
            var name = Convert.ToString(extensionCLSID == null ? null : extensionCLSID.Value);
            if (!items.Any(e => e.Name == name)) items.Add(new LicensedExtension(name));
        }
        public object FindExtension(object nameOrID)
        {
            var name = nameOrID is UID u ? Convert.ToString(u.Value) : Convert.ToString(nameOrID);
            return items.FirstOrDefault(e => string.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase));
        }
        /// <summary>
        /// This does nothing here, so no extension of the category is created or started;
        /// ArcObjects loads and starts them.
        /// </summary>
        public void StartupExtensions(UID componentCategory, object jitCategory, object initializationData) { }
        public void ShutdownExtensions() { }
    }
}
