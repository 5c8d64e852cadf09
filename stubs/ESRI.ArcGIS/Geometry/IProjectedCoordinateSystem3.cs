// Stand-in for the host's type ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem3.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IProjectedCoordinateSystem3 : IProjectedCoordinateSystem2
    {
    }
}
