// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.ITrigonometricOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface ITrigonometricOp
    {
        /// <summary>
        /// The real methods take a typed input raster; here each accepts up to six optional
        /// objects, so calls with missing or extra arguments still compile.
        /// </summary>
        IGeoDataset Sin(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Cos(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Tan(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset ATan(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset ASin(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset ACos(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
