// Stand-in for the host's type ESRI.ArcGIS.Geometry.IBezierCurve.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IBezierCurve
    {
    }
}
