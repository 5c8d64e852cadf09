// Stands in for Steema.TeeChart.Styles.BaseLine: a series drawn with a line pen; its colour is the pen's.
using System.Drawing;

namespace Steema.TeeChart.Styles
{
    public class BaseLine : Series
    {
        public Drawing.ChartPen LinePen { get; } = new Drawing.ChartPen();
        public override Color Color { get { return LinePen.Color; } set { LinePen.Color = value; } }

        internal override void Draw(Graphics g)
        {
            if (!LinePen.Visible) return;
            using (var pen = new Pen(LinePen.Color, LinePen.Width))
                for (int i = 0; i < Count - 1; i++) g.DrawLine(pen, CalcXPos(i), CalcYPos(i), CalcXPos(i + 1), CalcYPos(i + 1));
        }
    }
}
