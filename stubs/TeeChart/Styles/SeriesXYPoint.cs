// Stands in for Steema.TeeChart.Styles.SeriesXYPoint: one point of a series.
namespace Steema.TeeChart.Styles
{
    public class SeriesXYPoint
    {
        public SeriesXYPoint(double x, double y) { X = x; Y = y; }
        public double X { get; set; }
        public double Y { get; set; }
        public string Label { get; set; } = "";
    }
}
