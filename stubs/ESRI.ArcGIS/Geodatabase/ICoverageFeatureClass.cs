// Stand-in for the host's ESRI.ArcGIS.Geodatabase.ICoverageFeatureClass: a coverage feature class (none here).
namespace ESRI.ArcGIS.Geodatabase
{
    public interface ICoverageFeatureClass
    {
    }
}
