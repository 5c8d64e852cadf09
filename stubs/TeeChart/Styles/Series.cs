// Stands in for Steema.TeeChart.Styles.Series: a series of (x, y) values, with labels, on a chart. Clicked tells which
// of its points/segments lies under a screen position (-1 for none); XScreenToValue turns a screen x into a value.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Steema.TeeChart.Styles
{
    public class Series
    {
        private readonly List<string> labels = new List<string>();
        public TChart Chart { get; internal set; }
        public ValueList XValues { get; } = new ValueList();
        public ValueList YValues { get; } = new ValueList();
        public SeriesMarks Marks { get; } = new SeriesMarks();
        public Drawing.ChartBrush Brush { get; } = new Drawing.ChartBrush();
        public Drawing.ChartPen Pen { get; } = new Drawing.ChartPen();
        public Drawing.Shadow Shadow { get; } = new Drawing.Shadow();
        public string Title { get; set; } = "";
        public string LabelMember { get; set; }
        public int Transparency { get; set; }
        public string PercentFormat { get; set; } = "##0.## %";
        public string ValueFormat { get; set; } = "#,##0.###";
        public bool Visible { get; set; } = true;
        public virtual Color Color { get; set; } = Color.Red;

        public int Count { get { return XValues.Count; } }

        public SeriesXYPoint this[int index] { get { return new SeriesXYPoint(XValues[index], YValues[index]) { Label = labels[index] }; } }

        public int Add(double x, double y) { return Add(x, y, ""); }

        /// <summary>A labelled value; its x is its position.</summary>
        public int Add(double value, string text) { return Add(Count, value, text); }

        private int Add(double x, double y, string text)
        {
            XValues.Values.Add(x); YValues.Values.Add(y); labels.Add(text ?? "");
            Repaint();
            return Count - 1;
        }

        public void Clear()
        {
            XValues.Values.Clear(); YValues.Values.Clear(); labels.Clear();
            Repaint();
        }

        public void Repaint() { if (Chart != null) Chart.Invalidate(); }

        public double Total()
        {
            double t = 0;
            foreach (var y in YValues.Values) t += y;
            return t;
        }

        /// <summary>The text of point index's mark, as its marks style shows it.</summary>
        public string ValueMarkText(int index)
        {
            var p = this[index];
            double total = Total();
            string pct = total == 0 ? "" : (p.Y / total).ToString(PercentFormat.Replace(" ", ""));
            // Only the styles listed get their own text in this stub. Legend, PercentTotal,
            // LabelPercentTotal and XValue all fall through to the plain y value, whereas TeeChart
            // formats each of these styles in its own way.
            switch (Marks.Style)
            {
                case MarksStyles.Percent: return pct;
                case MarksStyles.Label: return p.Label;
                case MarksStyles.LabelPercent: return p.Label + " " + pct;
                case MarksStyles.LabelValue: return p.Label + " " + p.Y.ToString(ValueFormat);
                case MarksStyles.XY: return p.X.ToString(ValueFormat) + " " + p.Y.ToString(ValueFormat);
                default: return p.Y.ToString(ValueFormat);
            }
        }

        public int CalcXPos(int index) { return Chart.XPos(XValues[index]); }
        public int CalcYPos(int index) { return Chart.YPos(YValues[index]); }
        public double XScreenToValue(int x) { return Chart == null ? x : Chart.XValue(x); }

        public int Clicked(Point p) { return Clicked(p.X, p.Y); }

        /// <summary>The index of the point within a few pixels of (x, y), else of the segment start whose segment passes there; -1 for none.</summary>
        public virtual int Clicked(int x, int y)
        {
            if (Chart == null || !Visible) return -1;
            int hit = PointAt(x, y, 3);
            if (hit >= 0) return hit;
            for (int i = 0; i < Count - 1; i++)
                if (SegmentDistance(x, y, CalcXPos(i), CalcYPos(i), CalcXPos(i + 1), CalcYPos(i + 1)) <= 3) return i;
            return -1;
        }

        protected int PointAt(int x, int y, int tolerance)
        {
            for (int i = 0; i < Count; i++)
                if (Math.Abs(CalcXPos(i) - x) <= tolerance && Math.Abs(CalcYPos(i) - y) <= tolerance) return i;
            return -1;
        }

        private static double SegmentDistance(double px, double py, double ax, double ay, double bx, double by)
        {
            double dx = bx - ax, dy = by - ay, len = dx * dx + dy * dy;
            double t = len == 0 ? 0 : Math.Max(0, Math.Min(1, ((px - ax) * dx + (py - ay) * dy) / len));
            double cx = ax + t * dx - px, cy = ay + t * dy - py;
            return Math.Sqrt(cx * cx + cy * cy);
        }

        internal virtual void Draw(Graphics g)
        {
            using (var pen = new Pen(Color, 1))
                for (int i = 0; i < Count - 1; i++) g.DrawLine(pen, CalcXPos(i), CalcYPos(i), CalcXPos(i + 1), CalcYPos(i + 1));
        }
    }
}
