// Stand-in for the host's type ESRI.ArcGIS.Geometry.esriGeometryDimension.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public enum esriGeometryDimension
    {
        esriGeometryNoDimension = -1, esriGeometry0Dimension = 1, esriGeometry1Dimension = 2, esriGeometry2Dimension = 4,
        esriGeometry25Dimension = 5, esriGeometry3Dimension = 6
    }
}
