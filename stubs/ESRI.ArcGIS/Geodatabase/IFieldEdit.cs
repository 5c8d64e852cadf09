// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFieldEdit.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFieldEdit : IField
    {
        /// <summary>
        /// Unlike ArcObjects, where these stay read-only and the _2 setters are write-only, both
        /// sets here can be read and written.
        /// </summary>
        new string Name { get; set; }
        new string AliasName { get; set; }
        new esriFieldType Type { get; set; }
        new int Length { get; set; }
        new int Precision { get; set; }
        new int Scale { get; set; }
        new bool IsNullable { get; set; }
        new bool Editable { get; set; }
        new bool Required { get; set; }
        new bool DomainFixed { get; set; }
        new object DefaultValue { get; set; }
        new IDomain Domain { get; set; }
        new IGeometryDef GeometryDef { get; set; }
        string Name_2 { get; set; }
        string AliasName_2 { get; set; }
        esriFieldType Type_2 { get; set; }
        int Length_2 { get; set; }
        int Precision_2 { get; set; }
        int Scale_2 { get; set; }
        bool IsNullable_2 { get; set; }
        bool Editable_2 { get; set; }
        bool Required_2 { get; set; }
        bool DomainFixed_2 { get; set; }
        object DefaultValue_2 { get; set; }
        IDomain Domain_2 { get; set; }
        IGeometryDef GeometryDef_2 { get; set; }
    }
}
