// Stand-in for the host's type ESRI.ArcGIS.GeoAnalyst.RasterMakerOpClass.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.GeoAnalyst;
using ESRI.ArcGIS.SpatialAnalyst;

namespace ESRI.ArcGIS.GeoAnalyst
{
    public class RasterMakerOpClass : RasterMakerOp { }
}
