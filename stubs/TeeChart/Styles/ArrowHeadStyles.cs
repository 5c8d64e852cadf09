// Stands in for Steema.TeeChart.Styles.ArrowHeadStyles.
namespace Steema.TeeChart.Styles
{
    public enum ArrowHeadStyles { None, Line, Solid }
}
