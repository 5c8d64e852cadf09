// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.SpatialFilter.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A query filter with a geometry and a spatial relation (tested with NetTopologySuite).</summary>
    [ProgId("esriGeodatabase.SpatialFilter")]
    [System.Runtime.InteropServices.Guid("FDFEBD96-ED75-11D0-9A95-080009EC734B")]
    public class SpatialFilter : QueryFilter, ISpatialFilter
    {
        public IGeometry Geometry { get; set; }
        public esriSpatialRelEnum SpatialRel { get; set; } = esriSpatialRelEnum.esriSpatialRelIntersects;
        public string GeometryField { get; set; } = "";
        public string SpatialRelDescription { get; set; } = "";
        public esriSearchOrder SearchOrder { get; set; }
    }
}
