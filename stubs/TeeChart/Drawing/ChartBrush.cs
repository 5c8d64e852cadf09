// Stands in for Steema.TeeChart.Drawing.ChartBrush: a fill colour and its gradient.
namespace Steema.TeeChart.Drawing
{
    public class ChartBrush
    {
        public System.Drawing.Color Color { get; set; } = System.Drawing.Color.White;
        public Gradient Gradient { get; } = new Gradient();
    }
}
