// Stand-in for the host's type ESRI.ArcGIS.Display.IArrowMarkerSymbol: an arrowhead marker.
namespace ESRI.ArcGIS.Display
{
    public interface IArrowMarkerSymbol : IMarkerSymbol
    {
        esriArrowMarkerStyle Style { get; set; }
        double Length { get; set; }
        double Width { get; set; }
    }
}
