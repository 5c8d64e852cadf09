// Stands in for Steema.TeeChart.Styles.MultiPies.
namespace Steema.TeeChart.Styles
{
    public enum MultiPies { Automatic, Horizontal, Vertical, Disabled }
}
