// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISegment.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ISegment : ICurve
    {
    }
}
