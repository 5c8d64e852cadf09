// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISpatialReferenceFactory2.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ISpatialReferenceFactory2 : ISpatialReferenceFactory
    {
    }
}
