// Stand-in for the host's type ESRI.ArcGIS.esriSystem.UIDClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class UIDClass : UID { }
}
