// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.Field.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A field definition; every property keeps what is set (also through the _2 forms).</summary>
    [ProgId("esriGeodatabase.Field")]
    [System.Runtime.InteropServices.Guid("F94F7534-9FDF-11D0-BEC7-00805F7C4268")]
    public class Field : IField, IFieldEdit, IFieldEdit2, ESRI.ArcGIS.esriSystem.IClone
    {
        private string alias;
        public string Name { get; set; } = "";
        public string AliasName { get { return string.IsNullOrEmpty(alias) ? Name : alias; } set { alias = value; } }
        public esriFieldType Type { get; set; } = esriFieldType.esriFieldTypeString;
        public int Length { get; set; }
        public int Precision { get; set; }
        public int Scale { get; set; }
        public bool IsNullable { get; set; } = true;
        public bool Editable { get; set; } = true;
        public bool Required { get; set; }
        public bool DomainFixed { get; set; }
        public object DefaultValue { get; set; }
        public IDomain Domain { get; set; }
        public IGeometryDef GeometryDef { get; set; }
        public int VarType
        {
            get
            {
                switch (Type)
                {
                    case esriFieldType.esriFieldTypeSmallInteger: return 2;
                    case esriFieldType.esriFieldTypeInteger: case esriFieldType.esriFieldTypeOID: return 3;
                    case esriFieldType.esriFieldTypeSingle: return 4;
                    case esriFieldType.esriFieldTypeDouble: return 5;
                    case esriFieldType.esriFieldTypeDate: return 7;
                    case esriFieldType.esriFieldTypeString: case esriFieldType.esriFieldTypeGUID: case esriFieldType.esriFieldTypeGlobalID: return 8;
                }
                return 13;
            }
        }
        public bool CheckValue(object value)
        {
            if (value == null || value is DBNull) return IsNullable;
            try { RowValues.ToFieldType(this, value); return true; } catch (COMException) { return false; }
        }
        public string Name_2 { get { return Name; } set { Name = value; } }
        public string AliasName_2 { get { return AliasName; } set { AliasName = value; } }
        public esriFieldType Type_2 { get { return Type; } set { Type = value; } }
        public int Length_2 { get { return Length; } set { Length = value; } }
        public int Precision_2 { get { return Precision; } set { Precision = value; } }
        public int Scale_2 { get { return Scale; } set { Scale = value; } }
        public bool IsNullable_2 { get { return IsNullable; } set { IsNullable = value; } }
        public bool Editable_2 { get { return Editable; } set { Editable = value; } }
        public bool Required_2 { get { return Required; } set { Required = value; } }
        public bool DomainFixed_2 { get { return DomainFixed; } set { DomainFixed = value; } }
        public object DefaultValue_2 { get { return DefaultValue; } set { DefaultValue = value; } }
        public IDomain Domain_2 { get { return Domain; } set { Domain = value; } }
        public IGeometryDef GeometryDef_2 { get { return GeometryDef; } set { GeometryDef = value; } }
        public ESRI.ArcGIS.esriSystem.IClone Clone()
        {
            var f = (Field)MemberwiseClone();
            if (GeometryDef is GeometryDef g) f.GeometryDef = (IGeometryDef)g.Clone();
            return f;
        }
        public void Assign(ESRI.ArcGIS.esriSystem.IClone src)
        {
            var f = (Field)src;
            Name = f.Name; alias = f.alias; Type = f.Type; Length = f.Length; Precision = f.Precision; Scale = f.Scale;
            IsNullable = f.IsNullable; Editable = f.Editable; Required = f.Required; DefaultValue = f.DefaultValue; Domain = f.Domain; GeometryDef = f.GeometryDef;
        }
        public bool IsEqual(ESRI.ArcGIS.esriSystem.IClone other)
        {
            return other is Field f && string.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase) && f.Type == Type && f.Length == Length;
        }
        public bool IsIdentical(ESRI.ArcGIS.esriSystem.IClone other) { return ReferenceEquals(this, other); }
        /// <summary>
        /// Gives the field's name, so a field can be printed directly, whereas the host's COM
        /// object gives its type name from ToString.
        /// </summary>
        public override string ToString() { return Name; }
    }
}
