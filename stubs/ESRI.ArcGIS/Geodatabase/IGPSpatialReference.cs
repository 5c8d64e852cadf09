// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPSpatialReference: a spatial reference value.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPSpatialReference : IGPValue
    {
        ESRI.ArcGIS.Geometry.ISpatialReference SpatialReference { get; set; }
    }
}
