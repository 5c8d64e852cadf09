// Stand-in for the host's type ESRI.ArcGIS.Geometry.esriGeodeticType.
namespace ESRI.ArcGIS.Geometry
{
    public enum esriGeodeticType
    {
        esriGeodeticTypeGeodesic = 1
    }
}
