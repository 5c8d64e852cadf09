// Stands in for Steema.TeeChart.Styles.SeriesMarks: a series' point labels (kept, not drawn).
namespace Steema.TeeChart.Styles
{
    public class SeriesMarks : Drawing.TextShape
    {
        public SeriesMarks() { Visible = false; }
        public Callout Callout { get; } = new Callout();
        public MarksStyles Style { get; set; } = MarksStyles.Label;
    }
}
