// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.RasterConversionOp.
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
    [ProgId("esriGeoAnalyst.RasterConversionOp")]
    public class RasterConversionOp : RasterAnalysis, IConversionOp
    {
        /// <summary>
        /// All six arguments are ignored, and the call throws whatever they are, unlike the public
        /// RasterDataToPointFeatureData, which takes an input raster, an output workspace and a
        /// name and returns the new point feature data.
        /// </summary>
        public IGeoDataset RasterDataToPointFeatureData(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset RasterDataToPolygonFeatureData(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset RasterDataToLineFeatureData(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IGeoDataset ToFeatureData(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
        public IRasterDataset ToRasterDataset(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null) { throw NotAvailable(); }
    }
}
