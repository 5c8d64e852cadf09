// Stands in for Steema.TeeChart.Drawing.Gradient: a fill's gradient settings.
using System.Drawing;

namespace Steema.TeeChart.Drawing
{
    public class Gradient
    {
        public int Transparency { get; set; }
        public Color StartColor { get; set; }
        public Color EndColor { get; set; }
        public bool Visible { get; set; }
    }
}
