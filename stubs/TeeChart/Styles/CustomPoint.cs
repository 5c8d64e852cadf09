// Stands in for Steema.TeeChart.Styles.CustomPoint: a line series whose points carry a pointer (marker).
using System.Drawing;

namespace Steema.TeeChart.Styles
{
    public class CustomPoint : BaseLine
    {
        public SeriesPointer Pointer { get; } = new SeriesPointer();

        internal override void Draw(Graphics g)
        {
            base.Draw(g);
            if (!Pointer.Visible) return;
            using (var b = new SolidBrush(Color))
                for (int i = 0; i < Count; i++) g.FillEllipse(b, CalcXPos(i) - Pointer.HorizSize, CalcYPos(i) - Pointer.VertSize, 2 * Pointer.HorizSize, 2 * Pointer.VertSize);
        }
    }
}
