// Stand-in for the host's GPFeatureSchemaClass: keeps its geometry type.
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFeatureSchemaClass : IGPFeatureSchema
    {
        public ESRI.ArcGIS.Geometry.esriGeometryType GeometryType { get; set; }
    }
}
