// Stand-in for the host's type ESRI.ArcGIS.esriSystem.XMLReader.
using System;
using System.Runtime.InteropServices;
using System.Xml;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>Reads the XML text of an XMLStream; Current is the element the next ReadObject reads (null once read).</summary>
    [ProgId("esriSystem.XMLReader")]
    public class XMLReader : IXMLReader
    {
        internal XmlElement Current;
        public void ReadFrom(IStream inputStream)
        {
            var s = inputStream as XMLStream;
            if (s == null) throw new COMException("The input stream is not an XML stream.");
            var doc = new XmlDocument { XmlResolver = null };
            doc.LoadXml(s.Text);
            Current = doc.DocumentElement;
        }
    }
}
