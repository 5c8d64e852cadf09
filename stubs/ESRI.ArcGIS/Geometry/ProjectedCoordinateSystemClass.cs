// Stand-in for the host's type ESRI.ArcGIS.Geometry.ProjectedCoordinateSystemClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class ProjectedCoordinateSystemClass : ProjectedCoordinateSystem { }
}
