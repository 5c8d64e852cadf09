// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEdgeFeature.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEdgeFeature
    {
        IGeometry GeometryForEdgeElement(int edgeEID);
    }
}
