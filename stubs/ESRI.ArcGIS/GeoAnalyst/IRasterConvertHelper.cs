// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.IRasterConvertHelper.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.GeoAnalyst
{
    /// <summary>
    /// Six untyped optional arguments replace the host's typed parameters.
    /// </summary>
    public interface IRasterConvertHelper
    {
        IGeoDataset ToRaster1(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset ToShapefile1(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
