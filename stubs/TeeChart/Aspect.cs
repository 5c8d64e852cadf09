// Stands in for Steema.TeeChart.Aspect: the chart's 3D view settings (kept, not drawn).
namespace Steema.TeeChart
{
    public class Aspect
    {
        public double ElevationFloat { get; set; }
        public double RotationFloat { get; set; }
        public bool View3D { get; set; } = true;
        public bool ZoomText { get; set; } = true;
    }
}
