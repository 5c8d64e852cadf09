// Stands in for Steema.TeeChart.Wall: one wall of the chart's box.
namespace Steema.TeeChart
{
    public class Wall : Drawing.Shape
    {
        public bool AutoHide { get; set; }
    }
}
