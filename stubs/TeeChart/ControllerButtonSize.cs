// Stands in for Steema.TeeChart.ControllerButtonSize.
namespace Steema.TeeChart
{
    public enum ControllerButtonSize { Small, Normal, Large }
}
