// Stands in for Steema.TeeChart.Drawing.ChartPen: a line's colour, width and visibility.
namespace Steema.TeeChart.Drawing
{
    public class ChartPen
    {
        public System.Drawing.Color Color { get; set; } = System.Drawing.Color.Black;
        public int Width { get; set; } = 1;
        public bool Visible { get; set; } = true;
    }
}
