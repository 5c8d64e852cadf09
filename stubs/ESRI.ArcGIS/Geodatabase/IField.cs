// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IField.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IField
    {
        string Name { get; }
        string AliasName { get; }
        esriFieldType Type { get; }
        int Length { get; }
        int Precision { get; }
        int Scale { get; }
        bool IsNullable { get; }
        bool Editable { get; }
        bool Required { get; }
        bool DomainFixed { get; }
        object DefaultValue { get; }
        IDomain Domain { get; }
        IGeometryDef GeometryDef { get; }
        int VarType { get; }
        bool CheckValue(object value);
    }
}
