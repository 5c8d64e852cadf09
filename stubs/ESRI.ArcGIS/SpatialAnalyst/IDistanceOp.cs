// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.IDistanceOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface IDistanceOp
    {
        /// <summary>
        /// The real methods take fixed, typed parameters such as source rasters and distance
        /// limits; here every method accepts up to six optional objects, so argument lists that the
        /// real interface would reject still compile.
        /// </summary>
        IGeometryCollection CostPathAsPolyline(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset EucDistance(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset EucAllocation(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset CostPath(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset CostDistanceFull(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset CostBackLink(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset EucDistanceFull(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset CostDistance(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset EucDirection(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset CostAllocation(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
