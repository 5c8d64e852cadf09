// Stand-in for the host's type ESRI.ArcGIS.Display.IConnectionPointContainer.
using System;

namespace ESRI.ArcGIS.Display
{
    public interface IConnectionPointContainer
    {
        void EnumConnectionPoints(out IEnumConnectionPoints ppEnum);
        void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP);
    }
}
