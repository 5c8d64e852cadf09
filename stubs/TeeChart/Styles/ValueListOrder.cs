// Stands in for Steema.TeeChart.Styles.ValueListOrder.
namespace Steema.TeeChart.Styles
{
    public enum ValueListOrder { None, Ascending, Descending }
}
