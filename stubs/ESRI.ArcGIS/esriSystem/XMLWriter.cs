// Stand-in for the host's type ESRI.ArcGIS.esriSystem.XMLWriter.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>Writes serialized objects into the XMLStream given to WriteTo.</summary>
    [ProgId("esriSystem.XMLWriter")]
    public class XMLWriter : IXMLWriter
    {
        internal XMLStream Target;
        public void WriteTo(IStream outputStream)
        {
            Target = outputStream as XMLStream;
            if (Target == null) throw new COMException("The output stream is not an XML stream.");
            Target.Text = "";
        }
    }
}
