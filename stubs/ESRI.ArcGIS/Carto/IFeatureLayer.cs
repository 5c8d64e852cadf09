// Stand-in for the host's ESRI.ArcGIS.Carto.IFeatureLayer: a layer over a feature class.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    public interface IFeatureLayer : ILayer
    {
        IFeatureClass FeatureClass { get; set; }
        bool Selectable { get; set; }
        string DataSourceType { get; }
        IFeatureCursor Search(IQueryFilter queryFilter, bool recycling);
    }
}
