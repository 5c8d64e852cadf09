// Stand-in for the host's ESRI.ArcGIS.Carto.ISimpleRenderer: one symbol for all features.
namespace ESRI.ArcGIS.Carto
{
    public interface ISimpleRenderer
    {
        ESRI.ArcGIS.Display.ISymbol Symbol { get; set; }
        string Label { get; set; }
        string Description { get; set; }
    }
}
