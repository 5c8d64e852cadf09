// Stand-in for the host's type ESRI.ArcGIS.esriSystem.XMLReaderClass.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public class XMLReaderClass : XMLReader { }
}
