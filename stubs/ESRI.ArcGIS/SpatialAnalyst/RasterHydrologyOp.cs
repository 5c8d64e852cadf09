// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOp.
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
    [ProgId("esriSpatialAnalyst.RasterHydrologyOp")]
    public class RasterHydrologyOp : RasterAnalysis, IHydrologyOp
    {
        /// <summary>
        /// The real class computes the hydrology raster; here no argument is read or checked, so a
        /// call with invalid inputs fails exactly as a valid one does, and argument errors appear
        /// only against the real class.
        /// </summary>
        public IGeoDataset Watershed(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset FlowLength(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset Fill(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset FlowDirection(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset StreamLink(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset StreamToFeature(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset Sink(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset FlowAccumulation(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset Basin(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset SnapPourPoint(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset StreamOrder(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
    }
}
