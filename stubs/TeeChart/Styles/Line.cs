// Stands in for Steema.TeeChart.Styles.Line: a line series with markers.
namespace Steema.TeeChart.Styles
{
    public class Line : CustomPoint
    {
        public bool ColorEachLine { get; set; }
        public int LineHeight { get; set; }
        public bool Stairs { get; set; }
    }
}
