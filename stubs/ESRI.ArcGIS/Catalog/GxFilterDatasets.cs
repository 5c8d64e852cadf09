// Stand-in for the host's ESRI.ArcGIS.Catalog.GxFilterDatasets: the browse filter for datasets.
namespace ESRI.ArcGIS.Catalog
{
    public class GxFilterDatasets : IGxObjectFilter
    {
    }
}
