// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.RasterZonalOp.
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
    [ProgId("esriSpatialAnalyst.RasterZonalOp")]
    public class RasterZonalOp : RasterAnalysis, IZonalOp
    {
        public IGeoDataset ZonalStatistics(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset ZonalFill(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset ZonalGeometry(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public ITable ZonalStatisticsAsTable(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
    }
}
