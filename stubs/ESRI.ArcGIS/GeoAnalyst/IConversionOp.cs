// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.IConversionOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.GeoAnalyst
{
    /// <summary>
    /// Each method takes six untyped optional arguments, unlike the host's interface, whose methods
    /// have named, typed parameters.
    /// </summary>
    public interface IConversionOp
    {
        IGeoDataset RasterDataToPointFeatureData(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset RasterDataToPolygonFeatureData(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset RasterDataToLineFeatureData(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset ToFeatureData(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IRasterDataset ToRasterDataset(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
