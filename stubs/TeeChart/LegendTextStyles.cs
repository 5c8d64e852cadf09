// Stands in for Steema.TeeChart.LegendTextStyles.
namespace Steema.TeeChart
{
    public enum LegendTextStyles { Plain, LeftValue, RightValue, LeftPercent, RightPercent, XValue, Value, Percent, XAndValue, XAndPercent }
}
