// Stand-in for the host's type ESRI.ArcGIS.Editor.IEditLayers.
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Editor
{
    public interface IEditLayers
    {
        IFeatureLayer CurrentLayer { get; }
        void SetCurrentLayer(IFeatureLayer layer, int subtype);
        bool IsEditable(IFeatureLayer layer);
    }
}
