// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPFieldDomain: a field type domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPFieldDomain : IGPFieldDomain
    {
        public readonly System.Collections.Generic.List<esriFieldType> Types = new System.Collections.Generic.List<esriFieldType>();
        public readonly System.Collections.Generic.List<string> ExcludedFields = new System.Collections.Generic.List<string>();
        public void AddType(esriFieldType type) { Types.Add(type); }
        public void AddExcludeField(string fieldName) { ExcludedFields.Add(fieldName); }
        /// <summary>Every value is taken (the stand-in keeps no rule of this domain).</summary>
        public IGPMessage ValidateValue(IGPValue value) { return new GPMessage(); }
    }
}
