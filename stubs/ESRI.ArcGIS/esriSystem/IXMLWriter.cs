// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IXMLWriter.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IXMLWriter
    {
        void WriteTo(IStream outputStream);
    }
}
