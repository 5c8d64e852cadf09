// Stands in for Steema.TeeChart.Styles.Points: a series of markers only; a click hits a marker or nothing.
using System;
using System.Drawing;

namespace Steema.TeeChart.Styles
{
    public class Points : CustomPoint
    {
        public Points() { LinePen.Visible = false; }

        public override int Clicked(int x, int y)
        {
            if (Chart == null || !Visible) return -1;
            return PointAt(x, y, Math.Max(Pointer.HorizSize, Pointer.VertSize) + 1);
        }
    }
}
