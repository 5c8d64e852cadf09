// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPFeatureClassDomainClass: a feature type domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPFeatureClassDomainClass : IGPFeatureClassDomain
    {
        public readonly System.Collections.Generic.List<ESRI.ArcGIS.Geometry.esriGeometryType> Types = new System.Collections.Generic.List<ESRI.ArcGIS.Geometry.esriGeometryType>();
        public void AddType(ESRI.ArcGIS.Geometry.esriGeometryType type) { Types.Add(type); }
        public readonly System.Collections.Generic.List<esriFeatureType> FeatureTypes = new System.Collections.Generic.List<esriFeatureType>();
        public void AddFeatureType(esriFeatureType type) { FeatureTypes.Add(type); }
        /// <summary>Every value is taken (the stand-in keeps no rule of this domain).</summary>
        public IGPMessage ValidateValue(IGPValue value) { return new GPMessage(); }
    }
}
