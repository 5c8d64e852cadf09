// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFeatureClassName.
using System;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFeatureClassName
    {
        esriFeatureType FeatureType { get; set; }
        string ShapeFieldName { get; set; }
        esriGeometryType ShapeType { get; set; }
        IDatasetName FeatureDatasetName { get; set; }
    }
}
