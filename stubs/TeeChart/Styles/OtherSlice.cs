// Stands in for Steema.TeeChart.Styles.OtherSlice: a pie's "other" slice settings.
using System.Drawing;

namespace Steema.TeeChart.Styles
{
    public class OtherSlice { public Color Color { get; set; } public PieOtherStyles Style { get; set; } public string Text { get; set; } public double Value { get; set; } }
}
