// Stand-in for the host's type ESRI.ArcGIS.esriSystem.XMLFlagsClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class XMLFlagsClass : XMLFlags { }
}
