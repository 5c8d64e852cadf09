// Stand-in for the host's type ESRI.ArcGIS.SpatialAnalyst.RasterGeneralizeOpClass.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.SpatialAnalyst
{
    public class RasterGeneralizeOpClass : RasterGeneralizeOp { }
}
