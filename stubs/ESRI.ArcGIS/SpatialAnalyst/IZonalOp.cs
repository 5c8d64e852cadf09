// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.IZonalOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface IZonalOp
    {
        /// <summary>
        /// The real methods take typed zone and value rasters; here each accepts up to six optional
        /// objects.
        /// </summary>
        IGeoDataset ZonalStatistics(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset ZonalFill(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        IGeoDataset ZonalGeometry(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        ITable ZonalStatisticsAsTable(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
    }
}
