// Stand-in for the host's ESRI.ArcGIS.Carto.SimpleRenderer: keeps its symbol and label (draws nothing).
namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.SimpleRenderer")]
    public class SimpleRenderer : ISimpleRenderer, IFeatureRenderer
    {
        public ESRI.ArcGIS.Display.ISymbol Symbol { get; set; }
        public string Label { get; set; }
        public string Description { get; set; }
    }
}
