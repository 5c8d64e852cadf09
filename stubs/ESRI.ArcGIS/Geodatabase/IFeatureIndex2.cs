// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFeatureIndex2.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFeatureIndex2
    {
        IFeatureClass FeatureClass { get; set; }
        [System.Runtime.CompilerServices.IndexerName("OutputSpatialReference")]
        ISpatialReference this[string fieldName] { get; set; }
        void Index(ITrackCancel trackCancel, IEnvelope extent);
    }
}
