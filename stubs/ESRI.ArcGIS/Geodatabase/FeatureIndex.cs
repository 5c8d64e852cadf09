// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.FeatureIndex: a "spatial index" over a feature class that
// answers the nearest feature by measuring the distance to every feature (no index is built).
using System.Collections.Generic;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    [System.Runtime.InteropServices.ProgId("esriGeodatabase.FeatureIndex")]
    public class FeatureIndex : IFeatureIndex2, IIndexQuery2
    {
        private readonly Dictionary<string, ISpatialReference> outputSR = new Dictionary<string, ISpatialReference>();
        public IFeatureClass FeatureClass { get; set; }
        public ISpatialReference this[string fieldName]
        {
            get { ISpatialReference sr; return outputSR.TryGetValue(fieldName ?? "", out sr) ? sr : null; }
            set { outputSR[fieldName ?? ""] = value; }
        }
        public void Index(ITrackCancel trackCancel, IEnvelope extent) { }
        /// <summary>The OID of the feature nearest to location and its distance (-1 and -1 when there is none).</summary>
        public void NearestFeature(IGeometry location, out int featureID, out double distance)
        {
            featureID = -1; distance = -1;
            var near = location as IProximityOperator;
            IFeatureCursor cursor = FeatureClass == null || near == null ? null : FeatureClass.Search(null, false);
            IFeature f;
            while (cursor != null && (f = cursor.NextFeature()) != null)
            {
                if (f.Shape == null || f.Shape.IsEmpty) continue;
                double d = near.ReturnDistance(f.Shape);
                if (featureID < 0 || d < distance) { featureID = f.OID; distance = d; }
            }
        }
    }
}
