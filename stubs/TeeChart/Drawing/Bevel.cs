// Stands in for Steema.TeeChart.Drawing.Bevel: a panel's bevel settings.
namespace Steema.TeeChart.Drawing
{
    public class Bevel
    {
        public System.Drawing.Color ColorTwo { get; set; } = System.Drawing.Color.Gray;
        public BevelStyles Inner { get; set; } = BevelStyles.None;
        public BevelStyles Outer { get; set; } = BevelStyles.Raised;
    }
}
