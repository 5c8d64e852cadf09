// Stands in for Steema.TeeChart.Title: a chart header/footer text.
namespace Steema.TeeChart
{
    public class Title : Drawing.TextShape
    {
    }
}
