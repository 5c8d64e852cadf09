// Stands in for Steema.TeeChart.Grid: an axis grid's settings.
namespace Steema.TeeChart
{
    public class Grid : Drawing.ChartPen
    {
        public double ZPosition { get; set; }
        public System.Drawing.Drawing2D.DashStyle Style { get; set; }
    }
}
