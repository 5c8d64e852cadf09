// Stands in for Steema.TeeChart.Tools.Tool: a tool attached to a chart.
namespace Steema.TeeChart.Tools
{
    public class Tool { }
}
