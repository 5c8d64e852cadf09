// Stands in for Steema.TeeChart.TChart of the outside charting library: a control holding series, drawn as plain
// lines/points in a plot area scaled to the values of its visible series.
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Steema.TeeChart
{
    public class TChart : Control
    {
        public TChart()
        {
            Series = new SeriesCollection(this);
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
        }

        public Aspect Aspect { get; } = new Aspect();
        public Axes Axes { get; } = new Axes();
        public Title Header { get; } = new Title();
        public Title SubHeader { get; } = new Title();
        public Title Footer { get; } = new Title();
        public Title SubFooter { get; } = new Title();
        public Legend Legend { get; } = new Legend();
        public Panel Panel { get; } = new Panel();
        public Walls Walls { get; } = new Walls();
        public Zoom Zoom { get; } = new Zoom();
        public SeriesCollection Series { get; }

        /// <summary>The plot area: the client area less room for the axis labels.</summary>
        public Rectangle ChartRect
        {
            get
            {
                var r = ClientRectangle;
                return new Rectangle(r.Left + 50, r.Top + 10, Math.Max(1, r.Width - 60), Math.Max(1, r.Height - 40));
            }
        }

        /// <summary>Value range over the visible series with values (padded when flat); (0,1) when there are none.</summary>
        internal void Range(bool horizontal, out double min, out double max)
        {
            var vals = Series.Where(s => s.Visible && s.Count > 0).SelectMany(s => horizontal ? s.XValues.Values : s.YValues.Values).ToList();
            if (vals.Count == 0) { min = 0; max = 1; return; }
            min = vals.Min(); max = vals.Max();
            if (min == max) { min -= 1; max += 1; }
        }

        internal int XPos(double x) { Range(true, out var a, out var b); var r = ChartRect; return r.Left + (int)Math.Round((x - a) / (b - a) * r.Width); }
        internal int YPos(double y) { Range(false, out var a, out var b); var r = ChartRect; return r.Bottom - (int)Math.Round((y - a) / (b - a) * r.Height); }
        internal double XValue(int px) { Range(true, out var a, out var b); var r = ChartRect; return a + (px - r.Left) * (b - a) / r.Width; }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var g = e.Graphics;
            g.Clear(BackColor);
            var r = ChartRect;
            g.DrawRectangle(Pens.Gray, r);
            if (Axes.Left.Visible) g.DrawString(Axes.Left.Title.Text, Font, Brushes.Black, 2, r.Top);
            if (Axes.Bottom.Visible) g.DrawString(Axes.Bottom.Title.Text, Font, Brushes.Black, r.Left, r.Bottom + 12);
            foreach (var s in Series) if (s.Visible) s.Draw(g);
        }
    }
}
