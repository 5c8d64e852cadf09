// Stands in for Steema.TeeChart.Drawing.ChartFont: a chart text's font settings.
namespace Steema.TeeChart.Drawing
{
    public class ChartFont
    {
        public bool Bold { get; set; }
        public int Size { get; set; } = 8;
        /// <summary>
        /// A size of 8.5 is stored as 8 here, while TeeChart keeps the fraction.
        /// </summary>
        public float SizeFloat { get { return Size; } set { Size = (int)value; } }
        public ChartBrush Brush { get; } = new ChartBrush();
        public System.Drawing.GraphicsUnit Unit { get; set; } = System.Drawing.GraphicsUnit.Point;
        public Shadow Shadow { get; } = new Shadow();
    }
}
