// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    /// <summary>The Spatial Analyst licence is not available here: every operation fails with that message;
    /// the analysis environment keeps its settings.</summary>
    [ProgId("esriSpatialAnalyst.RasterDistanceOp")]
    public class RasterDistanceOp : RasterAnalysis, IDistanceOp
    {
        /// <summary>
        /// The real class computes distance and cost rasters; here no argument is read or checked,
        /// so a call with invalid inputs fails exactly as a valid one does, and errors in arguments
        /// show up only against the real class.
        /// </summary>
        public IGeometryCollection CostPathAsPolyline(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset EucDistance(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset EucAllocation(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset CostPath(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset CostDistanceFull(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset CostBackLink(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset EucDistanceFull(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset CostDistance(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset EucDirection(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset CostAllocation(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
    }
}
