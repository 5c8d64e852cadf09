// Stand-in for the host's ESRI.ArcGIS.Carto.IFeatureRenderer: how a feature layer draws (kept, never drawn).
namespace ESRI.ArcGIS.Carto
{
    public interface IFeatureRenderer
    {
    }
}
