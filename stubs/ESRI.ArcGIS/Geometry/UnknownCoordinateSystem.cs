// Stand-in for the host's type ESRI.ArcGIS.Geometry.UnknownCoordinateSystem.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A spatial reference without a known coordinate system.</summary>
    [ProgId("esriGeometry.UnknownCoordinateSystem")]
    public class UnknownCoordinateSystem : SpatialReferenceBase, IUnknownCoordinateSystem
    {
    }
}
