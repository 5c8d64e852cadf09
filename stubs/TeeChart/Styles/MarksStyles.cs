// Stands in for Steema.TeeChart.Styles.MarksStyles.
namespace Steema.TeeChart.Styles
{
    /// <summary>
    /// The text kinds a series mark can show.
    /// </summary>
    public enum MarksStyles { Value, Percent, Label, LabelPercent, LabelValue, Legend, PercentTotal, LabelPercentTotal, XValue, XY }
}
