// Stand-in for the host's type ESRI.ArcGIS.Geometry.ProjectedCoordinateSystem.
using System;
using System.Text.RegularExpressions;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A projected coordinate system: its unit comes from the text's last UNIT.</summary>
    [ProgId("esriGeometry.ProjectedCoordinateSystem")]
    public class ProjectedCoordinateSystem : SpatialReferenceBase, IProjectedCoordinateSystem3
    {
        public ILinearUnit CoordinateUnit
        {
            get
            {
                double f = UnitFactor(out var n);
                // Guesses the code from the unit name: Foot with US gives 9003, other Foot 9002,
                // anything else 9001 (meter), even Kilometer.
                return f > 0 ? new LinearUnit { Name = n, MetersPerUnit = f, FactoryCode = n.IndexOf("Foot", StringComparison.OrdinalIgnoreCase) >= 0 ? (n.IndexOf("US", StringComparison.OrdinalIgnoreCase) >= 0 ? 9003 : 9002) : 9001 } : new LinearUnit();
            }
        }
        public IGeographicCoordinateSystem GeographicCoordinateSystem
        {
            get
            {
                var m = Regex.Match(Wkt ?? "", "GEOGCS\\[.*?\\]\\]\\s*,\\s*PRIMEM\\[.*?\\]\\s*,\\s*UNIT\\[.*?\\]\\]");
                var g = new GeographicCoordinateSystem();
                if (m.Success) g.ImportFromESRISpatialReference(m.Value, out _);
                return g;
            }
        }
    }
}
