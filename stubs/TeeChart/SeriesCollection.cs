// Stands in for Steema.TeeChart.SeriesCollection: the chart's series in order; adding one ties it to the chart.
using System.Collections.ObjectModel;

namespace Steema.TeeChart
{
    public class SeriesCollection : Collection<Styles.Series>
    {
        private readonly TChart chart;
        public SeriesCollection(TChart chart) { this.chart = chart; }

        protected override void InsertItem(int index, Styles.Series item) { item.Chart = chart; base.InsertItem(index, item); chart.Invalidate(); }
        protected override void RemoveItem(int index) { this[index].Chart = null; base.RemoveItem(index); chart.Invalidate(); }
        protected override void ClearItems() { foreach (var s in this) s.Chart = null; base.ClearItems(); chart.Invalidate(); }
    }
}
