// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ISubtypes.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ISubtypes
    {
        bool HasSubtype { get; }
        int DefaultSubtypeCode { get; set; }
        string SubtypeFieldName { get; set; }
        int SubtypeFieldIndex { get; }
        IEnumSubtype Subtypes { get; }
        [System.Runtime.CompilerServices.IndexerName("Domain")]
        IDomain this[int subtypeCode, string fieldName] { get; set; }
        object get_DefaultValue(int subtypeCode, string fieldName);
        void AddSubtype(int subtypeCode, string subtypeName);
        void DeleteSubtype(int subtypeCode);
        string get_SubtypeName(int subtypeCode);
    }
}
