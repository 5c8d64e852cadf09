// Stand-in for the host's type ESRI.ArcGIS.Geometry.ILine.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ILine : ISegment
    {
        double Angle { get; }
        void PutCoords(IPoint from, IPoint to);
        void QueryCoords(IPoint from, IPoint to);
    }
}
