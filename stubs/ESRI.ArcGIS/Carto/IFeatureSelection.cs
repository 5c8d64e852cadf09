// Stand-in for the host's ESRI.ArcGIS.Carto.IFeatureSelection: the selected features of a feature layer.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    public interface IFeatureSelection
    {
        void SelectFeatures(IQueryFilter filter, esriSelectionResultEnum method, bool justOne);
        void SelectionChanged();
        ISelectionSet SelectionSet { get; set; }
        void Add(IFeature feature);
        void Clear();
        Display.IColor SelectionColor { get; set; }
    }
}
