// Stand-in for the host's type ESRI.ArcGIS.Geometry.IGeometryCollection.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>
    /// Geometry(int) is stub-only; the host's C# interop has get_Geometry.
    /// </summary>
    public interface IGeometryCollection
    {
        int GeometryCount { get; }
        IGeometry Geometry(int index);
        IGeometry get_Geometry(int index);
        void AddGeometry(IGeometry inGeometry, [Optional] ref object before, [Optional] ref object after);
        void AddGeometryCollection(IGeometryCollection newGeometries);
        void InsertGeometries(int index, int count, ref IGeometry newGeometries);
        void RemoveGeometries(int index, int count);
        void GeometriesChanged();
    }
}
