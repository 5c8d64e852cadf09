// Stands in for Steema.TeeChart.ChartController: the toolbar bound to a chart (a plain tool strip).
using System.Windows.Forms;

namespace Steema.TeeChart
{
    public class ChartController : ToolStrip
    {
        public ControllerButtonSize ButtonSize { get; set; }
        public TChart Chart { get; set; }
        public bool LabelValues { get; set; }
    }
}
