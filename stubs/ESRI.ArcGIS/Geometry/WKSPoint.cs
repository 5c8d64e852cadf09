// Stand-in for the host's type ESRI.ArcGIS.Geometry.WKSPoint: a plain coordinate pair.
namespace ESRI.ArcGIS.Geometry
{
    public struct WKSPoint
    {
        public double X;
        public double Y;
    }
}
