// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISpatialReferenceResolution.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ISpatialReferenceResolution
    {
        void SetDefaultXYResolution();
        void SetDefaultZResolution();
        void SetDefaultMResolution();
        double get_XYResolution(bool standardUnits);
        void set_XYResolution(bool standardUnits, double xyResolution);
    }
}
