// Stands in for Steema.TeeChart.Panel: the chart's background panel, its colour and margins.
namespace Steema.TeeChart
{
    public class Panel : Drawing.Shape
    {
        public double MarginLeft { get; set; }
        public double MarginTop { get; set; }
        public double MarginRight { get; set; }
        public double MarginBottom { get; set; }
        public System.Drawing.Color Color { get { return Brush.Color; } set { Brush.Color = value; } }
    }
}
