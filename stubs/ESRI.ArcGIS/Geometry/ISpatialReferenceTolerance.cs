// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISpatialReferenceTolerance.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ISpatialReferenceTolerance
    {
        double XYTolerance { get; set; }
        double ZTolerance { get; set; }
        double MTolerance { get; set; }
        void SetDefaultXYTolerance();
        void SetDefaultZTolerance();
        void SetDefaultMTolerance();
    }
}
