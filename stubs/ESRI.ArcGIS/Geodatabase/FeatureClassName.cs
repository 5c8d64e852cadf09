// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.FeatureClassName.
using System;
using ESRI.ArcGIS.Geometry;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>The name of a feature class.</summary>
    [ProgId("esriGeodatabase.FeatureClassName")]
    [System.Runtime.InteropServices.Guid("198846D0-CA42-11D1-AA7C-00C04FA33A15")]
    public class FeatureClassName : DatasetName, IFeatureClassName, ITableName
    {
        public FeatureClassName() { Type = esriDatasetType.esriDTFeatureClass; }
        public esriFeatureType FeatureType { get; set; } = esriFeatureType.esriFTSimple;
        public string ShapeFieldName { get; set; } = "Shape";
        public esriGeometryType ShapeType { get; set; }
        public IDatasetName FeatureDatasetName { get; set; }
    }
}
