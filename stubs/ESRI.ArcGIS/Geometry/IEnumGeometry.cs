// Stand-in for the host's type ESRI.ArcGIS.Geometry.IEnumGeometry.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IEnumGeometry
    {
        int Count { get; }
        IGeometry Next();
        void Reset();
    }
}
