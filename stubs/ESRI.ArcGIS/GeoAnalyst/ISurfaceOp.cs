// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.ISurfaceOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.GeoAnalyst
{
    /// <summary>
    /// Each method takes six untyped optional arguments in place of the host's named, typed
    /// parameters.
    /// </summary>
    public interface ISurfaceOp
    {
        IGeoDataset Curvature(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Slope(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Aspect(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Contour(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset HillShade(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
