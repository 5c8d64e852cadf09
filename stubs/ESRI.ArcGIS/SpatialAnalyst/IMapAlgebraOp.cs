// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.IMapAlgebraOp.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public interface IMapAlgebraOp
    {
        /// <summary>
        /// The real Execute takes a map algebra expression string; here it accepts up to six
        /// optional objects.
        /// </summary>
        IGeoDataset Execute(object a = null, object b = null, object c = null, object d = null, object e = null, object f = null);
        void BindRaster(IGeoDataset raster, string name);
        void UnbindRaster(string name);
    }
}
