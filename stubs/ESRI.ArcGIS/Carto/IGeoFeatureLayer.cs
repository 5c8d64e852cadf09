// Stand-in for the host's ESRI.ArcGIS.Carto.IGeoFeatureLayer: a feature layer with its renderer.
namespace ESRI.ArcGIS.Carto
{
    public interface IGeoFeatureLayer : IFeatureLayer
    {
        IFeatureRenderer Renderer { get; set; }
        esriSystem.UID RendererPropertyPageClassID { get; set; }
        IAnnotateLayerPropertiesCollection AnnotationProperties { get; set; }
        bool DisplayAnnotation { get; set; }
        string DisplayField { get; set; }
        Geodatabase.IFeatureClass DisplayFeatureClass { get; }
    }
}
