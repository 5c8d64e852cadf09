// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IGeometryDefEdit.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGeometryDefEdit : IGeometryDef
    {
        /// <summary>
        /// These can be set here, unlike ArcObjects, where only the write-only _2 members set them.
        /// </summary>
        new esriGeometryType GeometryType { get; set; }
        new bool HasZ { get; set; }
        new bool HasM { get; set; }
        new ISpatialReference SpatialReference { get; set; }
        new int GridCount { get; set; }
        new int AvgNumPoints { get; set; }
        esriGeometryType GeometryType_2 { get; set; }
        bool HasZ_2 { get; set; }
        bool HasM_2 { get; set; }
        ISpatialReference SpatialReference_2 { get; set; }
        int GridCount_2 { get; set; }
        void set_GridSize(int index, double size);
    }
}
