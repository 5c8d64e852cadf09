// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.GeometryDef.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>The geometry type, Z/M and spatial reference of a shape field.</summary>
    [ProgId("esriGeodatabase.GeometryDef")]
    public class GeometryDef : IGeometryDef, IGeometryDefEdit, ESRI.ArcGIS.esriSystem.IClone
    {
        private readonly Dictionary<int, double> grid = new Dictionary<int, double>();
        public esriGeometryType GeometryType { get; set; } = esriGeometryType.esriGeometryPolygon;
        public bool HasZ { get; set; }
        public bool HasM { get; set; }
        public ISpatialReference SpatialReference { get; set; }
        public int GridCount { get; set; }
        public int AvgNumPoints { get; set; }
        public esriGeometryType GeometryType_2 { get { return GeometryType; } set { GeometryType = value; } }
        public bool HasZ_2 { get { return HasZ; } set { HasZ = value; } }
        public bool HasM_2 { get { return HasM; } set { HasM = value; } }
        public ISpatialReference SpatialReference_2 { get { return SpatialReference; } set { SpatialReference = value; } }
        public int GridCount_2 { get { return GridCount; } set { GridCount = value; } }
        public double GridSize(int index) { return grid.TryGetValue(index, out var v) ? v : 0; }
        public void set_GridSize(int index, double size) { grid[index] = size; }
        public ESRI.ArcGIS.esriSystem.IClone Clone()
        {
            var g = new GeometryDef { GeometryType = GeometryType, HasZ = HasZ, HasM = HasM, SpatialReference = SpatialReference, GridCount = GridCount, AvgNumPoints = AvgNumPoints };
            foreach (var kv in grid) g.grid[kv.Key] = kv.Value;
            return g;
        }
        public void Assign(ESRI.ArcGIS.esriSystem.IClone src)
        {
            // Copies type, Z, M, spatial reference and grid count, but not AvgNumPoints or grid
            // sizes, unlike the library's Assign, which copies all properties.
            var g = (GeometryDef)src; GeometryType = g.GeometryType; HasZ = g.HasZ; HasM = g.HasM; SpatialReference = g.SpatialReference; GridCount = g.GridCount;
        }
        /// <summary>
        /// Compares only geometry type, Z and M, unlike the library's IsEqual, which compares all
        /// properties.
        /// </summary>
        public bool IsEqual(ESRI.ArcGIS.esriSystem.IClone other) { return other is GeometryDef g && g.GeometryType == GeometryType && g.HasZ == HasZ && g.HasM == HasM; }
        public bool IsIdentical(ESRI.ArcGIS.esriSystem.IClone other) { return ReferenceEquals(this, other); }
    }
}
