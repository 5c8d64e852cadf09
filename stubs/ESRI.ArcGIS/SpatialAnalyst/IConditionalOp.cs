// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.IConditionalOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface IConditionalOp
    {
        /// <summary>
        /// The real methods take typed rasters and values; here each accepts up to six optional
        /// objects, so any argument list compiles.
        /// </summary>
        IGeoDataset Con(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset SetNull(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Pick(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
