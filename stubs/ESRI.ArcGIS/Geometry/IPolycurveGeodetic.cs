// Stand-in for the host's type ESRI.ArcGIS.Geometry.IPolycurveGeodetic.
namespace ESRI.ArcGIS.Geometry
{
    public interface IPolycurveGeodetic
    {
        double LengthGeodetic(esriGeodeticType geodeticType, ILinearUnit lengthUnit);
    }
}
