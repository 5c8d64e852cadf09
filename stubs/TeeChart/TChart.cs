// Stands in for Steema.TeeChart.TChart of the outside charting library: a control holding series. It draws a pie
// (header, slices of the first series, legend of labels and values) when its first series is a pie, else the
// visible series as plain lines/points in a plot area scaled to their values; it exports itself as an image.
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Steema.TeeChart.Styles;

namespace Steema.TeeChart
{
    public class TChart : Control
    {
        private static readonly Color[] Palette = { Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.Goldenrod, Color.MediumPurple, Color.Chocolate, Color.CadetBlue, Color.OliveDrab, Color.Orchid, Color.Gray };

        public TChart()
        {
            Series = new SeriesCollection(this);
            Export = new Export(this);
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.SupportsTransparentBackColor, true);
        }

        public Aspect Aspect { get; } = new Aspect();
        public Axes Axes { get; } = new Axes();
        public Title Header { get; } = new Title();
        public Title SubHeader { get; } = new Title { Visible = false };
        public Title Footer { get; } = new Title();
        public Title SubFooter { get; } = new Title();
        public Legend Legend { get; } = new Legend();
        public Panel Panel { get; } = new Panel();
        public Walls Walls { get; } = new Walls();
        public Zoom Zoom { get; } = new Zoom();
        public SeriesCollection Series { get; }
        public ToolsCollection Tools { get; } = new ToolsCollection();
        public Export Export { get; }

        /// <summary>The chart as drawn at its current size.</summary>
        public Bitmap Bitmap { get { return Render(Math.Max(Width, 1), Math.Max(Height, 1)); } }

        /// <summary>Lays the chart out (measures the legend's text column) without showing it.</summary>
        public void Draw() { using (Render(Math.Max(Width, 1), Math.Max(Height, 1))) { } }

        /// <summary>The plot area: the client area less room for the axis labels.</summary>
        public Rectangle ChartRect
        {
            get
            {
                var r = ClientRectangle;
                // The plot area uses fixed pixel offsets in this stub and takes no account of
                // Panel's margins, the legend or the width of axis labels, all of which TeeChart's
                // layout takes into account.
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

        protected override void OnPaint(PaintEventArgs e) { Paint(e.Graphics, Width, Height); }

        internal Bitmap Render(int w, int h)
        {
            var bmp = new Bitmap(w, h);
            using (var g = Graphics.FromImage(bmp)) Paint(g, w, h);
            return bmp;
        }

        private void Paint(Graphics g, int w, int h)
        {
            // When the first series is not a pie, this stub draws no header, footer, legend or
            // axis scale, only the frame, the axis titles and the series, unlike TeeChart, which
            // draws all of these.
            if (Series.Count > 0 && Series[0] is Pie) { PaintPie(g, w, h); return; }
            g.Clear(BackColor);
            var r = ChartRect;
            g.DrawRectangle(Pens.Gray, r);
            if (Axes.Left.Visible) g.DrawString(Axes.Left.Title.Text, Font, Brushes.Black, 2, r.Top);
            if (Axes.Bottom.Visible) g.DrawString(Axes.Bottom.Title.Text, Font, Brushes.Black, r.Left, r.Bottom + 12);
            foreach (var s in Series) if (s.Visible) s.Draw(g);
        }

        private string LegendText(Series s, int i) { return s[i].Label + "  " + s[i].Y.ToString(s.ValueFormat); }

        private void PaintPie(Graphics g, int w, int h)
        {
            g.Clear(Panel.Color.IsEmpty || Panel.Color.A == 0 ? Color.White : Panel.Color);
            float y = 4;
            using (var font = new Font(FontFamily.GenericSansSerif, Math.Max(Header.Font.Size, 6), Header.Font.Bold ? FontStyle.Bold : FontStyle.Regular))
            {
                foreach (var shape in new[] { Header, SubHeader })
                {
                    if (!shape.Visible) continue;
                    var fmt = new StringFormat { Alignment = shape.Alignment };
                    var size = g.MeasureString(shape.Text, font, w);
                    g.DrawString(shape.Text, font, Brushes.Black, new RectangleF(0, y, w, size.Height), fmt);
                    y += size.Height + 2;
                }
                var s = Series[0];
                int textWidth = 0;
                for (int i = 0; i < s.Count; i++) textWidth = Math.Max(textWidth, (int)g.MeasureString(LegendText(s, i), font).Width);
                if (Legend.ColumnWidthAuto) Legend.ColumnWidths[0] = textWidth;
                // The legend always stands at the left of the pie in this stub, whatever
                // Legend.Alignment says, whereas TeeChart places the legend by its alignment.
                int legendWidth = Legend.ColumnWidths[0] + 20;
                float size2 = Math.Max(Math.Min(w - legendWidth - 20, h - y - 10), 10);
                var pie = new RectangleF(legendWidth + 10, y + 5, size2, size2);
                double total = s.Total();
                float start = 0;
                for (int i = 0; i < s.Count; i++)
                {
                    using (var b = new SolidBrush(Palette[i % Palette.Length]))
                    {
                        float sweep = total == 0 ? 0 : (float)(360.0 * s[i].Y / total);
                        if (sweep > 0) g.FillPie(b, pie.X, pie.Y, pie.Width, pie.Height, start, sweep);
                        start += sweep;
                        float ly = y + 5 + i * (font.Height + 2);
                        g.FillRectangle(b, 4, ly, 10, 10);
                        g.DrawString(LegendText(s, i), font, Brushes.Black, new RectangleF(18, ly, Legend.ColumnWidths[0], font.Height));
                    }
                }
            }
        }

        internal string ToSvg(int w, int h)
        {
            var sb = new System.Text.StringBuilder();
            // The SVG here holds only the header, subheader and legend texts, with no slices,
            // lines or axes, whereas TeeChart's SVG export draws the whole chart.
            sb.AppendFormat("<svg xmlns=\"http://www.w3.org/2000/svg\" width=\"{0}\" height=\"{1}\">", w, h);
            sb.AppendFormat("<text x=\"4\" y=\"16\">{0}</text>", System.Security.SecurityElement.Escape(Header.Text));
            if (SubHeader.Visible) sb.AppendFormat("<text x=\"4\" y=\"34\">{0}</text>", System.Security.SecurityElement.Escape(SubHeader.Text));
            if (Series.Count > 0)
                for (int i = 0; i < Series[0].Count; i++)
                    sb.AppendFormat("<text x=\"4\" y=\"{0}\">{1}</text>", 56 + 18 * i, System.Security.SecurityElement.Escape(LegendText(Series[0], i)));
            sb.Append("</svg>");
            return sb.ToString();
        }
    }
}
