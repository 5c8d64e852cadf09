// Stand-in for the host's type ESRI.ArcGIS.esriSystem.LicensedExtension.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>An extension of the extension manager whose licence cannot be had: enabling it fails, so it stays unavailable.</summary>
    public class LicensedExtension : IExtension, IExtensionConfig
    {
        internal LicensedExtension(string name) { Name = name; }
        public string Name { get; private set; }
        public string Description { get { return Name; } }
        public string ProductName { get { return Name; } }
        public esriExtensionState State
        {
            get { return esriExtensionState.esriESUnavailable; }
            set
            {
                if (value == esriExtensionState.esriESEnabled)
                    throw new System.Runtime.InteropServices.COMException("The extension " + Name + " is not licensed here.", unchecked((int)0x80040213));
            }
        }
        public void Shutdown() { }
        public void Startup(ref object initializationData) { }
    }
}
