// Stands in for Steema.TeeChart.Drawing.Gradient: a fill's gradient settings.
namespace Steema.TeeChart.Drawing
{
    public class Gradient
    {
        public int Transparency { get; set; }
    }
}
