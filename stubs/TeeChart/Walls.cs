// Stands in for Steema.TeeChart.Walls: the chart's four walls.
namespace Steema.TeeChart
{
    public class Walls
    {
        public Wall Back { get; } = new Wall();
        public Wall Bottom { get; } = new Wall();
        public Wall Left { get; } = new Wall();
        public Wall Right { get; } = new Wall();
        public bool View3D { get; set; } = true;
    }
}
