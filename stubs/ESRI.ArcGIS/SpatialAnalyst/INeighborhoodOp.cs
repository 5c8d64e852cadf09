// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.INeighborhoodOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface INeighborhoodOp
    {
        /// <summary>
        /// The real methods take fixed, typed parameters such as a neighborhood; here each accepts
        /// up to six optional objects.
        /// </summary>
        IGeoDataset FocalStatistics(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset BlockStatistics(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset FocalFlow(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
