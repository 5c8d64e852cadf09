// Stand-in for the host's IGPFeatureSchema: the schema of a feature output (its geometry type).
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPFeatureSchema : IGPSchema
    {
        ESRI.ArcGIS.Geometry.esriGeometryType GeometryType { get; set; }
    }
}
