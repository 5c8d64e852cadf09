// Stand-in for the host's type ESRI.ArcGIS.Geometry.IArea.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IArea
    {
        double Area { get; }
        IPoint Centroid { get; }
        IPoint LabelPoint { get; }
        void QueryCentroid(IPoint outPoint);
        void QueryLabelPoint(IPoint outPoint);
    }
}
