// Stand-in for the host's ESRI.ArcGIS.Carto.IGeoFeatureLayer: a feature layer with its renderer.
namespace ESRI.ArcGIS.Carto
{
    public interface IGeoFeatureLayer : IFeatureLayer
    {
        IFeatureRenderer Renderer { get; set; }
    }
}
