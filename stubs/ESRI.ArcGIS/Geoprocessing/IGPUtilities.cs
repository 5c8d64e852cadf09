// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.IGPUtilities.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPUtilities
    {
        IFeatureClass OpenFeatureClassFromString(string catalogPath);
        IRasterDataset OpenRasterDatasetFromString(string catalogPath);
        ITable OpenTableFromString(string catalogPath);
    }
}
