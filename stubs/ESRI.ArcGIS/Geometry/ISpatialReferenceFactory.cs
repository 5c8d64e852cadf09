// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISpatialReferenceFactory.
using System;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>
    /// CreateUnit yields ILinearUnit here; the host's yields plain IUnit.
    /// </summary>
    public interface ISpatialReferenceFactory
    {
        ISpatialReference CreateESRISpatialReferenceFromPRJFile(string prjFile);
        ISpatialReference CreateESRISpatialReferenceFromPRJ(string prj);
        ISpatialReference CreateSpatialReference(int factoryCode);
        IGeographicCoordinateSystem CreateGeographicCoordinateSystem(int gcsType);
        IProjectedCoordinateSystem CreateProjectedCoordinateSystem(int pcsType);
        ILinearUnit CreateUnit(int unitType);
        object CreateGeoTransformation(int gtType);
    }
}
