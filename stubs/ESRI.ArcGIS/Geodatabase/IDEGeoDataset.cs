// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IDEGeoDataset: a geographic dataset data element.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDEGeoDataset : IDataElement
    {
    }
}
