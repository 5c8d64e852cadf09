// Stands in for Steema.TeeChart.Legend: the chart's legend and its title.
namespace Steema.TeeChart
{
    public class Legend : Drawing.TextShape
    {
        public Title Title { get; } = new Title();
    }
}
