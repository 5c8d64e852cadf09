// Stands in for Steema.TeeChart.AxisLabels: an axis's value labels and their number format.
namespace Steema.TeeChart
{
    public class AxisLabels : Drawing.TextShape
    {
        public string ValueFormat { get; set; } = "#,##0.###";
    }
}
