// Stand-in for the host's type ESRI.ArcGIS.esriSystem.XMLSerializerClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class XMLSerializerClass : XMLSerializer { }
}
