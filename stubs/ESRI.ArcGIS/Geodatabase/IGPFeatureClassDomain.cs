// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPFeatureClassDomain: a feature type domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPFeatureClassDomain : IGPDomain
    {
        void AddType(ESRI.ArcGIS.Geometry.esriGeometryType type);
        void AddFeatureType(esriFeatureType type);
    }
}
