// Stand-in for the host's ESRI.ArcGIS.Carto.IMap: a map (data frame) with its list of layers.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    public interface IMap
    {
        string Name { get; set; }
        bool Expanded { get; set; }
        /// <summary>
        /// An IEnumFeature here; ArcObjects types it ISelection.
        /// </summary>
        ESRI.ArcGIS.Geodatabase.IEnumFeature FeatureSelection { get; }
        ESRI.ArcGIS.esriSystem.esriUnits MapUnits { get; }
        int LayerCount { get; }
        bool UseSymbolLevels { get; set; }
        ILayer Layer(int index);
        IEnumLayer Layers(UID uid, bool recursive);
        void AddLayer(ILayer layer);
        void DeleteLayer(ILayer layer);
        void ClearLayers();
        ISpatialReference SpatialReference { get; set; }
        void ClearSelection();
        int SelectionCount { get; }
        double MapScale { get; set; }
    }
}
