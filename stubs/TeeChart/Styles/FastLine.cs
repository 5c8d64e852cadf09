// Stands in for Steema.TeeChart.Styles.FastLine: a plain line series; Stairs draws it as steps.
using System.Drawing;

namespace Steema.TeeChart.Styles
{
    public class FastLine : BaseLine
    {
        public bool Stairs { get; set; }

        internal override void Draw(Graphics g)
        {
            if (!Stairs) { base.Draw(g); return; }
            using (var pen = new Pen(LinePen.Color, LinePen.Width))
                for (int i = 0; i < Count - 1; i++)
                {
                    g.DrawLine(pen, CalcXPos(i), CalcYPos(i), CalcXPos(i + 1), CalcYPos(i));
                    g.DrawLine(pen, CalcXPos(i + 1), CalcYPos(i), CalcXPos(i + 1), CalcYPos(i + 1));
                }
        }
    }
}
