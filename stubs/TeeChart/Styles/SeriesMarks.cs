// Stands in for Steema.TeeChart.Styles.SeriesMarks: a series' point labels and where each stands (kept, not drawn).
using System.Collections.Generic;

namespace Steema.TeeChart.Styles
{
    public class SeriesMarks : Drawing.TextShape
    {
        public SeriesMarks() { Visible = false; }
        public Callout Callout { get; } = new Callout();
        public MarksStyles Style { get; set; } = MarksStyles.Label;
        public int ArrowLength { get; set; }
        public MarkPositions Positions { get; } = new MarkPositions();

        /// <summary>A point with settable coordinates (callers change X and Y in place).</summary>
        public class MarkPoint { public int X { get; set; } public int Y { get; set; } }

        /// <summary>Where one mark stands: its box and the arrow from the point to it.</summary>
        public class Position
        {
            public MarkPoint LeftTop { get; } = new MarkPoint();
            public MarkPoint ArrowFrom { get; } = new MarkPoint();
            public MarkPoint ArrowTo { get; } = new MarkPoint();
            public bool Custom { get; set; }
            public int Width { get; set; }
            public int Height { get; set; }
        }

        public class MarkPositions
        {
            private readonly List<Position> items = new List<Position>();
            public Position this[int index]
            {
                get { while (items.Count <= index) items.Add(new Position()); return items[index]; }
            }
            public int Count { get { return items.Count; } }
        }
    }
}
