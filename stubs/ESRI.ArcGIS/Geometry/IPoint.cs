// Stand-in for the host's type ESRI.ArcGIS.Geometry.IPoint.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IPoint : IGeometry
    {
        double X { get; set; }
        double Y { get; set; }
        double Z { get; set; }
        double M { get; set; }
        int ID { get; set; }
        void PutCoords(double X, double Y);
        void QueryCoords(out double X, out double Y);
        int Compare(IPoint otherPoint);
    }
}
