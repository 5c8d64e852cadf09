// Stand-in for the host's ESRI.ArcGIS.Catalog.IGxDataset: a catalog entry of a dataset.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Catalog
{
    public interface IGxDataset : IGxObject
    {
        IDataset Dataset { get; }
        IDatasetName DatasetName { get; }
    }
}
