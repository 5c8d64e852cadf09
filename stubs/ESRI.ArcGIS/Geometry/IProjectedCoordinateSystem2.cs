// Stand-in for the host's type ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem2.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IProjectedCoordinateSystem2 : IProjectedCoordinateSystem
    {
    }
}
