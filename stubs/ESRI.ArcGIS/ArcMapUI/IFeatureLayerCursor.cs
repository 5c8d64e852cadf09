// Stand-in for the host's type ESRI.ArcGIS.ArcMapUI.IFeatureLayerCursor.
namespace ESRI.ArcGIS.ArcMapUI
{
    public interface IFeatureLayerCursor
    {
    }
}
