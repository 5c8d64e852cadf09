// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPFieldDomain: a field type domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPFieldDomain : IGPDomain
    {
        void AddType(esriFieldType type);
        void AddExcludeField(string fieldName);
    }
}
