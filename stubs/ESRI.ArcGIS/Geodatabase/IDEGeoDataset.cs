// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IDEGeoDataset: a geographic dataset data element.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDEGeoDataset : IDataElement
    {
        ESRI.ArcGIS.Geometry.IEnvelope Extent { get; set; }
        ESRI.ArcGIS.Geometry.ISpatialReference SpatialReference { get; set; }
    }
}
