// Stand-in for the host's type ESRI.ArcGIS.Geometry.esriShapeType.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public enum esriShapeType
    {
        esriShapeNull = 0, esriShapePoint = 1, esriShapePolyline = 3, esriShapePolygon = 5, esriShapeMultipoint = 8,
        esriShapePointZ = 11, esriShapePolylineZ = 10, esriShapePolygonZ = 19, esriShapeMultipointZ = 20,
        esriShapePointZM = 9, esriShapePolylineZM = 13, esriShapePolygonZM = 15, esriShapeMultipointZM = 18,
        esriShapePointM = 21, esriShapePolylineM = 23, esriShapePolygonM = 25, esriShapeMultipointM = 28,
        esriShapeMultiPatch = 32, esriShapeGeneralPolyline = 50, esriShapeGeneralPolygon = 51, esriShapeGeneralPoint = 52,
        esriShapeGeneralMultipoint = 53, esriShapeGeneralMultiPatch = 54
    }
}
