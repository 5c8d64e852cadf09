// Stand-in for the host's type ESRI.ArcGIS.Geometry.esriSRUnitType.
namespace ESRI.ArcGIS.Geometry
{
    public enum esriSRUnitType
    {
        esriSRUnit_Meter = 9001
    }
}
