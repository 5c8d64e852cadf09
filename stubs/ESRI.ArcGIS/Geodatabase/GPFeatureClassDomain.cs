// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPFeatureClassDomain: a feature class domain (the class GPFeatureClassDomainClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPFeatureClassDomain : GPFeatureClassDomainClass { }
}
