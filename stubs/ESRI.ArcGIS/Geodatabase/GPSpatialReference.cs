// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPSpatialReference: a spatial reference value.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPSpatialReference : IGPSpatialReference
    {
    }
}
