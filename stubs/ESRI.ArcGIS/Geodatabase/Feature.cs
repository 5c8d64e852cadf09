// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.Feature.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A row of a feature class, with its shape.</summary>
    public class Feature : Row, IFeature, IFeatureBuffer
    {
        internal Feature(FeatureClass owner, object[] values) : base(owner, values) { }
        private int ShapeIndex { get { return ((FeatureClass)Owner).ShapeIndex; } }
        public IGeometry Shape
        {
            get { return ShapeIndex >= 0 ? Values[ShapeIndex] as IGeometry : null; }
            set { if (ShapeIndex >= 0) Values[ShapeIndex] = value == null ? (object)DBNull.Value : value; }
        }
        public IGeometry ShapeCopy
        {
            get { var s = Shape as ESRI.ArcGIS.esriSystem.IClone; return s == null ? null : (IGeometry)s.Clone(); }
        }
        public IEnvelope Extent { get { return Shape == null ? new Envelope() : Shape.Envelope; } }
        public esriFeatureType FeatureType { get { return ((FeatureClass)Owner).FeatureType; } }
    }
}
