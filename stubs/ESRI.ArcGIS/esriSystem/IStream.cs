// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IStream (a byte stream object; the parts only pass it along).
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IStream
    {
    }
}
