// Stand-in for the host's type ESRI.ArcGIS.Display.ICartographicLineSymbol: a line symbol with caps, joins and decorations.
namespace ESRI.ArcGIS.Display
{
    public interface ICartographicLineSymbol : ILineSymbol
    {
    }
}
