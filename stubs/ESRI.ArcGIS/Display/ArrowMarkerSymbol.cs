// Stand-in for the host's type ESRI.ArcGIS.Display.ArrowMarkerSymbol: keeps its settings (draws nothing).
namespace ESRI.ArcGIS.Display
{
    public class ArrowMarkerSymbol : IArrowMarkerSymbol, ISymbol
    {
        public esriArrowMarkerStyle Style { get; set; }
        public double Length { get; set; } = 8;
        public double Width { get; set; } = 6;
        public IColor Color { get; set; }
        public double Size { get; set; } = 8;
        public double Angle { get; set; }
        public double XOffset { get; set; }
        public double YOffset { get; set; }
        public esriRasterOpCode ROP2 { get; set; } = esriRasterOpCode.esriROPCopyPen;
    }
}
