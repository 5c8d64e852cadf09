// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IXMLReader.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IXMLReader
    {
        void ReadFrom(IStream inputStream);
    }
}
