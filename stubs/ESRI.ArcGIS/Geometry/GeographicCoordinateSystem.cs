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
        /// <summary>
        /// Always a fresh degree unit here, whatever unit the WKT names, while ArcObjects gives the
        /// system's own angular unit.
        /// </summary>
        public IAngularUnit CoordinateUnit { get { return new AngularUnit(); } }
        public IDatum Datum
        {
            get
            {
                var m = Regex.Match(Wkt ?? "", "DATUM\\[\"([^\"]*)\"");
                var a = Regex.Match(Wkt ?? "", "SPHEROID\\[\"[^\"]*\",([^,\\]]*),([^,\\]]*)");
                return new Datum
                {
                    Name = m.Success ? m.Groups[1].Value : "",
                    Spheroid = new Spheroid
                    {
                        SemiMajorAxis = a.Success ? double.Parse(a.Groups[1].Value, System.Globalization.CultureInfo.InvariantCulture) : 0,
                        Flattening = a.Success && double.TryParse(a.Groups[2].Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var inv) && inv != 0 ? 1 / inv : 0
                    }
                };
            }
        }
    }
}
