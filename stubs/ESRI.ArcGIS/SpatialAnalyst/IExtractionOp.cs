// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.IExtractionOp.
using System;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface IExtractionOp
    {
        /// <summary>
        /// Points keeps typed parameters, but the other methods here accept up to six optional
        /// objects instead of the real typed parameters.
        /// </summary>
        IGeoDataset Points(IGeoDataset inRaster, IPointCollection points, bool keepInside = false);
        IGeoDataset Polygon(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Rectangle(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Circle(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Raster(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Attribute(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
