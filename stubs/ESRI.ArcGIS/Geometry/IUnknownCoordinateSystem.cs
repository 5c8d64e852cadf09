// Stand-in for the host's type ESRI.ArcGIS.Geometry.IUnknownCoordinateSystem.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IUnknownCoordinateSystem : ISpatialReference
    {
    }
}
