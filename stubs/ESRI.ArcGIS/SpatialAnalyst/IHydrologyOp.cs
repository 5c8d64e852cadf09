// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface IHydrologyOp
    {
        /// <summary>
        /// The real methods take fixed, typed parameters such as elevation or flow-direction
        /// rasters; here every method accepts up to six optional objects, so argument lists the
        /// real interface would reject still compile.
        /// </summary>
        IGeoDataset Watershed(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset FlowLength(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Fill(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset FlowDirection(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset StreamLink(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset StreamToFeature(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Sink(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset FlowAccumulation(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset Basin(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset SnapPourPoint(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset StreamOrder(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
