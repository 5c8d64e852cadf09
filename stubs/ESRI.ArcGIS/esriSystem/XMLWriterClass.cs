// Stand-in for the host's type ESRI.ArcGIS.esriSystem.XMLWriterClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class XMLWriterClass : XMLWriter { }
}
