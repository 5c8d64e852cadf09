// Stands in for Steema.TeeChart.Drawing.TextShape: a shape with text (its Lines), a font and an alignment.
using System.Drawing;

namespace Steema.TeeChart.Drawing
{
    public class TextShape : Shape
    {
        public ChartFont Font { get; } = new ChartFont();
        public string[] Lines { get; set; } = new string[0];
        public string Text
        {
            get { return string.Join("\n", Lines); }
            set { Lines = (value ?? "").Replace("\r\n", "\n").Split('\n'); }
        }
        public Gradient Gradient { get { return Brush.Gradient; } }
        public bool Transparent { get; set; }
        public bool AdjustFrame { get; set; } = true;
        public StringAlignment Alignment { get; set; } = StringAlignment.Center;
        public Color Color { get { return Brush.Color; } set { Brush.Color = value; } }
    }
}
