// Helper of the stand-in (not a host type): the shared base of the domain classes.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>What a coded value or range domain keeps: name, description, field type and policies.</summary>
    public abstract class DomainBase : IDomain
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public abstract esriDomainType Type { get; }
        public esriFieldType FieldType { get; set; } = esriFieldType.esriFieldTypeInteger;
        public esriMergePolicyType MergePolicy { get; set; } = esriMergePolicyType.esriMPTDefaultValue;
        public esriSplitPolicyType SplitPolicy { get; set; } = esriSplitPolicyType.esriSPTDefaultValue;
        public int DomainID { get; internal set; }
        public string Owner { get; set; } = "";
    }
}
