// Stand-in for the host's ESRI.ArcGIS.Catalog.GxFilterFeatureClasses: the browse filter for feature classes.
namespace ESRI.ArcGIS.Catalog
{
    public class GxFilterFeatureClasses : IGxObjectFilter
    {
    }
}
