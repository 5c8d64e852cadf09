// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPSpatialReferenceType: the spatial reference data type.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPSpatialReferenceType : IGPDataType
    {
    }
}
