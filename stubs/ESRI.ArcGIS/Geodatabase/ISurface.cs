// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ISurface.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ISurface
    {
        double ZFactor { get; set; }
        double GetElevation(IPoint point);
        void InterpolateShape(IGeometry fromShape, out IGeometry toShape);
    }
}
