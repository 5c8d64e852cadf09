// Stands in for Steema.TeeChart.Styles.MarksPie: a pie's mark settings.
namespace Steema.TeeChart.Styles
{
    public class MarksPie { public int LegSize { get; set; } public bool VertCenter { get; set; } }
}
