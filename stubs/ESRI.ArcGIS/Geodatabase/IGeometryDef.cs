// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IGeometryDef.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGeometryDef
    {
        esriGeometryType GeometryType { get; }
        bool HasZ { get; }
        bool HasM { get; }
        ISpatialReference SpatialReference { get; }
        int GridCount { get; }
        int AvgNumPoints { get; }
        /// <summary>
        /// ArcObjects exposes this to C# only as get_GridSize.
        /// </summary>
        double GridSize(int index);
    }
}
