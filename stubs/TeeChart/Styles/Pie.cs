// Stands in for Steema.TeeChart.Styles.Pie: a pie series (its values and labels; the chart draws the first pie).
namespace Steema.TeeChart.Styles
{
    public class Pie : Series
    {
        public int CustomXRadius { get; set; }
        public int CustomYRadius { get; set; }
        public bool AutoMarkPosition { get; set; }
        public MarksPie MarksPie { get; } = new MarksPie();
        public MultiPies MultiPie { get; set; }
        public OtherSlice OtherSlice { get; } = new OtherSlice();
    }
}
