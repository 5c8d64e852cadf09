// Stand-in for the host's type ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class SpatialReferenceEnvironmentClass : SpatialReferenceEnvironment { }
}
