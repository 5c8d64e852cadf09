// Stands in for Steema.TeeChart.Drawing.Shape: a chart part's frame, fill, bevel, shadow and visibility.
namespace Steema.TeeChart.Drawing
{
    public class Shape
    {
        public bool Visible { get; set; } = true;
        public ChartPen Pen { get; } = new ChartPen();
        public ChartBrush Brush { get; } = new ChartBrush();
        public Bevel Bevel { get; } = new Bevel();
        public Shadow Shadow { get; } = new Shadow();
    }
}
