// Stands in for Steema.TeeChart.Styles.SeriesPointer: the marker drawn at each point of a series.
namespace Steema.TeeChart.Styles
{
    public class SeriesPointer
    {
        public Drawing.ChartBrush Brush { get; } = new Drawing.ChartBrush();
        public Drawing.ChartPen Pen { get; } = new Drawing.ChartPen();
        public bool Draw3D { get; set; }
        public int HorizSize { get; set; } = 4;
        public int VertSize { get; set; } = 4;
        public PointerStyles Style { get; set; } = PointerStyles.Rectangle;
        public bool Visible { get; set; } = true;
    }
}
