// Stand-in for the host's type ESRI.ArcGIS.Geometry.IProximityOperator.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IProximityOperator
    {
        double ReturnDistance(IGeometry other);
        IPoint ReturnNearestPoint(IPoint p, esriSegmentExtension extension);
        void QueryNearestPoint(IPoint p, esriSegmentExtension extension, IPoint nearest);
    }
}
