// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.IGeneralizeOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface IGeneralizeOp
    {
        /// <summary>
        /// The real methods take fixed, typed parameters; here each accepts up to six optional
        /// objects, so argument lists the real interface would reject still compile.
        /// </summary>
        IGeoDataset Shrink(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Expand(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset RegionGroup(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Nibble(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset MajorityFilter(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset BoundaryClean(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
