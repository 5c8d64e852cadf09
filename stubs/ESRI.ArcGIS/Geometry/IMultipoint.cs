// Stand-in for the host's type ESRI.ArcGIS.Geometry.IMultipoint.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IMultipoint : IGeometry
    {
    }
}
