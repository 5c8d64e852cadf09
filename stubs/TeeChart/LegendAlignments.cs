// Stands in for Steema.TeeChart.LegendAlignments.
namespace Steema.TeeChart
{
    public enum LegendAlignments { Left, Right, Top, Bottom }
}
