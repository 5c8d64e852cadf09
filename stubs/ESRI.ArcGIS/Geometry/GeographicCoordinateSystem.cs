// Stand-in for the host's type ESRI.ArcGIS.Geometry.GeographicCoordinateSystem.
using System;
using System.Text.RegularExpressions;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A geographic coordinate system in degrees.</summary>
    [ProgId("esriGeometry.GeographicCoordinateSystem")]
    public class GeographicCoordinateSystem : SpatialReferenceBase, IGeographicCoordinateSystem2
    {
        public IAngularUnit CoordinateUnit { get { return new AngularUnit(); } }
        public IDatum Datum
        {
            get { var m = Regex.Match(Wkt ?? "", "DATUM\\[\"([^\"]*)\""); return new Datum { Name = m.Success ? m.Groups[1].Value : "" }; }
        }
    }
}
