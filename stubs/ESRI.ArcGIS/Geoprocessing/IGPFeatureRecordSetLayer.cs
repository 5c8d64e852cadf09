// Stand-in for the host's IGPFeatureRecordSetLayer: a feature set value (interactive points or a feature class).
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPFeatureRecordSetLayer : IGPRecordSet
    {
    }
}
