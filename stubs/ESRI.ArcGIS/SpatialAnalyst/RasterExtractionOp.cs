// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOp.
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
    [ProgId("esriSpatialAnalyst.RasterExtractionOp")]
    public class RasterExtractionOp : RasterAnalysis, IExtractionOp
    {
        /// <summary>
        /// Unlike the interface, keepInside has no default here, so a call through this class type
        /// must pass all three arguments; no argument is read before the call fails.
        /// </summary>
        public IGeoDataset Points(IGeoDataset inRaster, IPointCollection points, bool keepInside) { throw NotAvailable(); }
        public IGeoDataset Polygon(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset Rectangle(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset Circle(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset Raster(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset Attribute(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
    }
}
