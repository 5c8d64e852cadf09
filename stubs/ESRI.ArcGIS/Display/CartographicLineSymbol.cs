// Stand-in for the host's type ESRI.ArcGIS.Display.CartographicLineSymbol: keeps its colour, width and decoration (draws nothing).
namespace ESRI.ArcGIS.Display
{
    public class CartographicLineSymbol : ICartographicLineSymbol, ILineProperties, ISymbol
    {
        public IColor Color { get; set; }
        public double Width { get; set; } = 1;
        public ILineDecoration LineDecoration { get; set; }
        public esriRasterOpCode ROP2 { get; set; } = esriRasterOpCode.esriROPCopyPen;
    }
}
