// Stand-in for the host's type ESRI.ArcGIS.Geometry.IGeometry.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IGeometry
    {
        esriGeometryType GeometryType { get; }
        esriGeometryDimension Dimension { get; }
        ISpatialReference SpatialReference { get; set; }
        IEnvelope Envelope { get; }
        bool IsEmpty { get; }
        void SetEmpty();
        void QueryEnvelope(IEnvelope outEnvelope);
        void Project(ISpatialReference newReferenceSystem);
        void SnapToSpatialReference();
        void GeoNormalize();
    }
}
