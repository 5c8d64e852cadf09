// Stands in for Steema.TeeChart.Aspect: the chart's 3D view settings (kept, not drawn).
namespace Steema.TeeChart
{
    public class Aspect
    {
        public int Chart3DPercent { get; set; }
        public int Elevation { get; set; }
        public double ElevationFloat { get; set; }
        public bool Orthogonal { get; set; }
        public int Perspective { get; set; }
        public int Rotation { get; set; }
        public double RotationFloat { get; set; }
        public bool View3D { get; set; } = true;
        public bool ZoomText { get; set; } = true;
        public double ZOffset { get; set; }
        /// <summary>
        /// Zoom starts at 0 in this stub, while TeeChart's default is 100 percent.
        /// </summary>
        public int Zoom { get; set; }
        public double ZoomFloat { get; set; }
    }
}
