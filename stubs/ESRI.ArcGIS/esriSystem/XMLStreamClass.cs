// Stand-in for the host's type ESRI.ArcGIS.esriSystem.XMLStreamClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class XMLStreamClass : XMLStream { }
}
