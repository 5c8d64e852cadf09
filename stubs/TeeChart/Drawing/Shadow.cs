// Stands in for Steema.TeeChart.Drawing.Shadow: a shadow's visibility, size and fill.
namespace Steema.TeeChart.Drawing
{
    public class Shadow
    {
        public bool Visible { get; set; }
        public int Height { get; set; }
        public int Width { get; set; }
        public ChartBrush Brush { get; } = new ChartBrush();
    }
}
