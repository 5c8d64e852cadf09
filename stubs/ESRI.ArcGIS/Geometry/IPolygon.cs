// Stand-in for the host's type ESRI.ArcGIS.Geometry.IPolygon.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IPolygon : IPolycurve
    {
        int ExteriorRingCount { get; }
        void Close();
        void SimplifyPreserveFromTo();
    }
}
