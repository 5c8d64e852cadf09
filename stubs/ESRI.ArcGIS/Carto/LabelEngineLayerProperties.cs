// Stand-in for the host's type ESRI.ArcGIS.Carto.LabelEngineLayerProperties: one label class of a layer.
namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.LabelEngineLayerProperties")]
    public class LabelEngineLayerProperties : IAnnotateLayerProperties, ILabelEngineLayerProperties
    {
        public string Class { get; set; } = "Default";
        public string WhereClause { get; set; } = "";
        public string Expression { get; set; } = "";
        public object Symbol { get; set; }
    }
}
