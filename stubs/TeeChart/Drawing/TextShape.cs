// Stands in for Steema.TeeChart.Drawing.TextShape: a shape with text (its Lines) and a font.
namespace Steema.TeeChart.Drawing
{
    public class TextShape : Shape
    {
        public ChartFont Font { get; } = new ChartFont();
        public string[] Lines { get; set; } = new string[0];
        public string Text
        {
            get { return string.Join("\n", Lines); }
            set { Lines = (value ?? "").Split('\n'); }
        }
    }
}
