// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.RasterConvertHelper.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.GeoAnalyst
{
    /// <summary>The Spatial Analyst licence is not available here: every operation fails with that message;
    /// the analysis environment keeps its settings.</summary>
    [ProgId("esriGeoAnalyst.RasterConvertHelper")]
    public class RasterConvertHelper : RasterAnalysis, IRasterConvertHelper
    {
        public IGeoDataset ToRaster1(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset ToShapefile(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset ToShapefile1(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
    }
}
