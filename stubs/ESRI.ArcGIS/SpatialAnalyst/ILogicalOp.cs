// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.ILogicalOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface ILogicalOp
    {
        /// <summary>
        /// The real methods take fixed, typed rasters or values; here every method accepts up to
        /// six optional objects, so argument lists that the real interface would reject, such as a
        /// missing second operand, still compile.
        /// </summary>
        IGeoDataset IsNull(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset NotEqual(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset GreaterThan(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset GreaterThanEqual(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset BooleanNot(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset LessThan(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset LessThanEqual(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset EqualTo(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset BooleanOr(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset BooleanAnd(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset BooleanXOr(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Test(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
