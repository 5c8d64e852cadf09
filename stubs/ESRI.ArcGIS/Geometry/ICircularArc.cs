// Stand-in for the host's type ESRI.ArcGIS.Geometry.ICircularArc.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ICircularArc
    {
        void PutCoordsByAngle(IPoint cp, double fromAngle, double centralAngle, double arcRadius);
    }
}
