// Stand-in for the host's type ESRI.ArcGIS.Geometry.IGeoTransformation.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IGeoTransformation
    {
    }
}
