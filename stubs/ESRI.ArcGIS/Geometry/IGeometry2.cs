// Stand-in for the host's type ESRI.ArcGIS.Geometry.IGeometry2.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IGeometry2 : IGeometry
    {
        void ProjectEx(ISpatialReference newReferenceSystem, esriTransformDirection direction, IGeoTransformation geoTransformation, bool bAngularDensify, double maxSegmentLength, double maxDeviation);
    }
}
