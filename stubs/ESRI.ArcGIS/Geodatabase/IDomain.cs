// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IDomain.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDomain
    {
        string Name { get; set; }
        string Description { get; set; }
        esriDomainType Type { get; }
        esriFieldType FieldType { get; set; }
        esriMergePolicyType MergePolicy { get; set; }
        esriSplitPolicyType SplitPolicy { get; set; }
        int DomainID { get; }
        string Owner { get; set; }
    }
}
