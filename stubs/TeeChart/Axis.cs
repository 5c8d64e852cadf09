// Stands in for Steema.TeeChart.Axis: an axis with its title, labels and grid (the chart scales itself to the values).
namespace Steema.TeeChart
{
    public class Axis
    {
        public bool Automatic { get; set; } = true;
        public bool Visible { get; set; } = true;
        public Grid Grid { get; } = new Grid();
        public AxisLabels Labels { get; } = new AxisLabels();
        public AxisTitle Title { get; } = new AxisTitle();
    }
}
