// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IExtensionManager.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IExtensionManager
    {
        int ExtensionCount { get; }
        object FindExtension(object nameOrID);
    }
}
