// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPFeatureLayer: a feature layer value: its catalog path as text.
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFeatureLayer : IGPFeatureLayer
    {
    }
}
