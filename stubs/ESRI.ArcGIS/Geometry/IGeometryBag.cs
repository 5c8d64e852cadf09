// Stand-in for the host's type ESRI.ArcGIS.Geometry.IGeometryBag.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IGeometryBag : IGeometry
    {
    }
}
