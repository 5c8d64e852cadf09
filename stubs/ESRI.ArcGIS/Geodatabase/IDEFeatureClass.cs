// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IDEFeatureClass: a feature class data element.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDEFeatureClass : IDEGeoDataset, IDETable
    {
    }
}
