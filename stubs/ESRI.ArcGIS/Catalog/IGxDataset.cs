// Stand-in for the host's ESRI.ArcGIS.Catalog.IGxDataset: a catalog entry of a dataset.
namespace ESRI.ArcGIS.Catalog
{
    public interface IGxDataset : IGxObject
    {
    }
}
