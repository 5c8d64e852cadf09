// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.IReclassOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface IReclassOp
    {
        /// <summary>
        /// The real methods take fixed, typed parameters such as a remap; here each accepts up to
        /// six optional objects.
        /// </summary>
        IGeoDataset Slice(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Lookup(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Reclass(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset ReclassByASCIIFile(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset ReclassByRemap(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
