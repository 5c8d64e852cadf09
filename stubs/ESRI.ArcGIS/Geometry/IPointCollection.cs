// Stand-in for the host's type ESRI.ArcGIS.Geometry.IPointCollection.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>
    /// Point(int) is stub-only; the host's C# interop uses get_Point.
    /// </summary>
    public interface IPointCollection
    {
        int PointCount { get; }
        IPoint Point(int index);
        IPoint get_Point(int index);
        void AddPoint(IPoint inPoint, [Optional] ref object before, [Optional] ref object after);
        void AddPointCollection(IPointCollection newPoints);
        void InsertPoints(int index, int count, ref IPoint newPoints);
        void InsertPointCollection(int index, IPointCollection newPoints);
        void UpdatePoint(int i, IPoint p);
        void ReplacePoints(int index, int comingIn, int goingAway, ref IPoint newPoints);
        void RemovePoints(int index, int count);
        void QueryPoint(int index, IPoint outPoint);
        IEnumVertex EnumVertices { get; }
    }
}
