// Stand-in for the host's type ESRI.ArcGIS.Geometry.IPath.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IPath : ICurve
    {
    }
}
