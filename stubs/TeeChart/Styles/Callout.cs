// Stands in for Steema.TeeChart.Styles.Callout: the connector of a series mark.
namespace Steema.TeeChart.Styles
{
    public class Callout
    {
        public ArrowHeadStyles ArrowHead { get; set; }
        public int ArrowHeadSize { get; set; } = 8;
        public Drawing.ChartBrush Brush { get; } = new Drawing.ChartBrush();
        public int Distance { get; set; }
        public bool Draw3D { get; set; }
        public int Length { get; set; }
        public PointerStyles Style { get; set; }
        public bool Visible { get; set; }
    }
}
