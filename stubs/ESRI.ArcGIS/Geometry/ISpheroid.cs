// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISpheroid.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ISpheroid
    {
        double SemiMajorAxis { get; }
    }
}
