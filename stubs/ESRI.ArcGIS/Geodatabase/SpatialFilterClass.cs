// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.SpatialFilterClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class SpatialFilterClass : SpatialFilter { }
}
