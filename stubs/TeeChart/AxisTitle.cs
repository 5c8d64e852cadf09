// Stands in for Steema.TeeChart.AxisTitle: an axis's title; Caption is its text.
namespace Steema.TeeChart
{
    public class AxisTitle : Drawing.TextShape
    {
        public string Caption { get { return Text; } set { Text = value; } }
    }
}
