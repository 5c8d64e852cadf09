// Stand-in for the host's type ESRI.ArcGIS.esriSystem.ExtensionManagerClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class ExtensionManagerClass : ExtensionManager { }
}
