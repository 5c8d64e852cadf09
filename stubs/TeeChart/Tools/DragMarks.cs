// Stands in for Steema.TeeChart.Tools.DragMarks: the tool that lets the user drag series marks (kept, no dragging).
namespace Steema.TeeChart.Tools
{
    public class DragMarks : Tool { }
}
