// Stands in for Steema.TeeChart.Styles.PieOtherStyles.
namespace Steema.TeeChart.Styles
{
    public enum PieOtherStyles { None, BelowPercent, BelowValue }
}
