// Stand-in for the host's ESRI.ArcGIS.Geometry.IHitTest: finds the part of a geometry nearest a point.
namespace ESRI.ArcGIS.Geometry
{
    public interface IHitTest
    {
        bool HitTest(IPoint QueryPoint, double searchRadius, esriGeometryHitPartType geometryPart, IPoint hitPoint,
                     ref double hitDistance, ref int hitPartIndex, ref int hitSegmentIndex, ref bool bRightSide);
    }
}
