// Stands in for Steema.TeeChart.Drawing.BevelStyles.
namespace Steema.TeeChart.Drawing
{
    public enum BevelStyles { None, Lowered, Raised }
}
