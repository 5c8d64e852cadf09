// Stands in for Steema.TeeChart.Zoom: the chart's zoom settings.
namespace Steema.TeeChart
{
    public class Zoom
    {
        public int MinPixels { get; set; } = 16;
        public Drawing.ChartPen Pen { get; } = new Drawing.ChartPen();
    }
}
