// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.Fields.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>An ordered list of fields, found by name without regard to case.</summary>
    [ProgId("esriGeodatabase.Fields")]
    public class Fields : IFields, IFieldsEdit, ESRI.ArcGIS.esriSystem.IClone
    {
        internal readonly List<IField> List = new List<IField>();
        public int FieldCount { get { return List.Count; } set { FieldCount_2 = value; } }
        public int FieldCount_2 { set { while (List.Count > value) List.RemoveAt(List.Count - 1); while (List.Count < value) List.Add(null); } }
        public IField Field(int index) { return List[index]; }
        public IField get_Field(int index) { return List[index]; }
        [System.Runtime.CompilerServices.IndexerName("Field_2")]
        public IField this[int index] { get { return List[index]; } set { List[index] = value; } }
        public int FindField(string name)
        {
            if (name == null) return -1;
            name = name.Trim().Trim('"', '[', ']');
            int dot = name.LastIndexOf('.');
            for (int i = 0; i < List.Count; i++) if (List[i] != null && string.Equals(List[i].Name, name, StringComparison.OrdinalIgnoreCase)) return i;
            // Unlike ArcObjects, this stub also strips quotes and brackets from the name. It
            // retries with the part after the last dot. It also retries with the first ten
            // characters, so "LongFieldName1" finds a field named "LongFieldN".
            if (dot > 0) return FindField(name.Substring(dot + 1));
            // A dBASE file keeps ten characters of a longer name.
            if (name.Length > 10) return FindField(name.Substring(0, 10));
            return -1;
        }
        public int FindFieldByAliasName(string name)
        {
            for (int i = 0; i < List.Count; i++) if (List[i] != null && string.Equals(List[i].AliasName, name, StringComparison.OrdinalIgnoreCase)) return i;
            return -1;
        }
        public void AddField(IField field) { List.Add(field); }
        public void DeleteField(IField field)
        {
            int i = List.IndexOf(field);
            if (i < 0 && field != null) i = FindField(field.Name);
            if (i >= 0) List.RemoveAt(i);
        }
        public void DeleteAllFields() { List.Clear(); }
        public ESRI.ArcGIS.esriSystem.IClone Clone()
        {
            var c = new Fields();
            foreach (var f in List) c.List.Add(f is ESRI.ArcGIS.esriSystem.IClone cl ? (IField)cl.Clone() : f);
            return c;
        }
        public void Assign(ESRI.ArcGIS.esriSystem.IClone src) { List.Clear(); List.AddRange(((Fields)src.Clone()).List); }
        public bool IsEqual(ESRI.ArcGIS.esriSystem.IClone other)
        {
            var o = other as Fields;
            if (o == null || o.FieldCount != FieldCount) return false;
            for (int i = 0; i < List.Count; i++) if (o.FindField(List[i].Name) < 0) return false;
            return true;
        }
        public bool IsIdentical(ESRI.ArcGIS.esriSystem.IClone other) { return ReferenceEquals(this, other); }
    }
}
