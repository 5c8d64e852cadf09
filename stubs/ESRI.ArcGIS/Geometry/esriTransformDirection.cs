// Stand-in for the host's type ESRI.ArcGIS.Geometry.esriTransformDirection.
namespace ESRI.ArcGIS.Geometry
{
    public enum esriTransformDirection
    {
        esriTransformForward = 0,
        esriTransformReverse = 1
    }
}
