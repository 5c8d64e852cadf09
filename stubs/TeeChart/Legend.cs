// Stands in for Steema.TeeChart.Legend: the chart's legend, its title and layout.
namespace Steema.TeeChart
{
    public class Legend : Drawing.TextShape
    {
        public Title Title { get; } = new Title();
        public LegendAlignments Alignment { get; set; }
        public LegendStyles LegendStyle { get; set; }
        public LegendTextStyles TextStyle { get; set; }
        public LegendSymbol Symbol { get; } = new LegendSymbol();
        public bool ColumnWidthAuto { get; set; } = true;
        /// <summary>Column widths in pixels; the first is the text column, measured when a pie is drawn.</summary>
        public int[] ColumnWidths { get; } = new int[2];
    }
}
