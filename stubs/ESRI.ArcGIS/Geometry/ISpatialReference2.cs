// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISpatialReference2.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ISpatialReference2 : ISpatialReference
    {
    }
}
