// Stands in for Steema.TeeChart.LegendSymbol: the legend's symbol settings.
namespace Steema.TeeChart
{
    public class LegendSymbol { public bool Squared { get; set; } }
}
