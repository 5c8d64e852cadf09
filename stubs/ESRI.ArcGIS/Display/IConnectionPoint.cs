// Stand-in for the host's type ESRI.ArcGIS.Display.IConnectionPoint.
using System;

namespace ESRI.ArcGIS.Display
{
    public interface IConnectionPoint
    {
        void GetConnectionInterface(out Guid pIID);
        void Advise(object pUnkSink, out uint pdwCookie);
        void Unadvise(uint dwCookie);
    }
}
