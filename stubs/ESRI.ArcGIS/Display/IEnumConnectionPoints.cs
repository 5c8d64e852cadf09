// Stand-in for the host's type ESRI.ArcGIS.Display.IEnumConnectionPoints.
using System;

namespace ESRI.ArcGIS.Display
{
    public interface IEnumConnectionPoints
    {
        void RemoteNext(uint cConnections, out IConnectionPoint ppCP, out uint pcFetched);
        void Skip(uint cConnections);
        void Reset();
    }
}
