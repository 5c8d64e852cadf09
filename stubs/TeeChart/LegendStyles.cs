// Stands in for Steema.TeeChart.LegendStyles.
namespace Steema.TeeChart
{
    public enum LegendStyles { Auto, Series, Values, LastValues }
}
