// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.Table.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using ESRI.ArcGIS.esriSystem;
using NetTopologySuite.IO.Esri.Dbf;
using NetTopologySuite.IO.Esri.Dbf.Fields;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A table of a folder workspace: a dBASE file (.dbf) read and written through NetTopologySuite.IO.Esri.
    /// The rows live in memory and the file is written again after each change (Store, Delete, insert, schema).</summary>
    public class Table : ITable, IObjectClass, IDataset, IClassSchemaEdit, ISchemaLock, ISubtypes
    {
        internal readonly Workspace Ws;
        internal readonly string Folder;
        internal string DatasetName;
        internal FeatureDataset Dataset;
        internal Fields FieldList = new Fields();
        internal readonly List<object[]> Records = new List<object[]>();
        internal int OidIndex;
        internal int nextOid;
        private string alias;
        internal string stamp;
        private static readonly Dictionary<string, Table> open = new Dictionary<string, Table>(StringComparer.OrdinalIgnoreCase);

        internal Table(Workspace ws, string folder, string name) { Ws = ws; Folder = folder; DatasetName = name; }

        internal virtual string Extension { get { return ".dbf"; } }
        internal string FilePath { get { return System.IO.Path.Combine(Folder, DatasetName + Extension); } }
        /// <summary>A geodatabase table's names file: each dBASE field name that was cut, with the field's full name.</summary>
        internal string NamesPath { get { return System.IO.Path.Combine(Folder, DatasetName + ".names"); } }
        internal virtual string OidName { get { return Ws.IsGdb ? "OBJECTID" : "OID"; } }
        internal int OidBase { get { return Ws.IsGdb ? 1 : 0; } }

        /// <summary>The one table object of a file: opened once and read again when the file changed.</summary>
        internal static Table OpenFile(Workspace ws, string folder, string name, bool feature)
        {
            var path = System.IO.Path.Combine(folder, name + (feature ? ".shp" : ".dbf"));
            lock (open)
            {
                if (open.TryGetValue(path, out var t) && t.Ws.Root.Equals(ws.Root, StringComparison.OrdinalIgnoreCase)) { t.Refresh(); return t; }
                t = feature ? new FeatureClass(ws, folder, name) : new Table(ws, folder, name);
                t.Load();
                open[path] = t;
                return t;
            }
        }
        /// <summary>Writes a new table's file and keeps the table object for later opening.</summary>
        internal static Table CreateFile(Table t, IFields fields)
        {
            var list = new Fields();
            for (int i = 0; i < fields.FieldCount; i++) list.AddField((IField)((IClone)fields.Field(i)).Clone());
            if (!Enumerable.Range(0, list.FieldCount).Any(i => list.Field(i).Type == esriFieldType.esriFieldTypeOID))
                list.List.Insert(0, new Field { Name = t.OidName, Type = esriFieldType.esriFieldTypeOID, IsNullable = false, Editable = false, Required = true });
            t.SetFields(list);
            t.nextOid = t.OidBase;
            t.Save();
            t.Load();
            lock (open) open[t.FilePath] = t;
            return t;
        }
        internal virtual void SetFields(Fields list)
        {
            // A geodatabase keeps names longer than dBASE's ten characters: they are read back from the names file.
            if (Ws.IsGdb && File.Exists(NamesPath))
            {
                var longNames = File.ReadAllLines(NamesPath).Select(l => l.Split('\t')).Where(a => a.Length == 2).ToDictionary(a => a[0], a => a[1], StringComparer.OrdinalIgnoreCase);
                foreach (var f in list.List.OfType<Field>()) if (longNames.TryGetValue(f.Name, out var n)) f.Name = n;
            }
            FieldList = list;
            OidIndex = Enumerable.Range(0, list.FieldCount).First(i => list.Field(i).Type == esriFieldType.esriFieldTypeOID);
        }
        internal string Stamp()
        {
            var fi = new FileInfo(FilePath);
            return fi.Exists ? fi.LastWriteTimeUtc.Ticks + ":" + fi.Length : "";
        }
        internal void Refresh()
        {
            if (Stamp() != stamp) Load();
        }

        // Reading and writing the file.
        internal virtual void Load()
        {
            if (!File.Exists(FilePath)) throw new COMException("The table " + DatasetName + " does not exist in " + Folder + ".", unchecked((int)0x80040351));
            Records.Clear();
            using (var r = new DbfReader(FilePath))
            {
                var list = new Fields();
                list.AddField(new Field { Name = OidName, Type = esriFieldType.esriFieldTypeOID, IsNullable = false, Editable = false, Required = true });
                foreach (var f in r.Fields) list.AddField(FromDbf(f));
                SetFields(list);
                int oid = OidBase;
                while (r.Read(out bool deleted))
                {
                    var v = NewValues();
                    v[OidIndex] = oid++;
                    if (deleted) continue;
                    for (int i = 0; i < r.Fields.Count; i++) v[i + 1] = FromDbfValue(list.Field(i + 1), r.Fields[i].Value);
                    Records.Add(v);
                }
                nextOid = oid;
            }
            stamp = Stamp();
        }
        internal virtual void Save()
        {
            Directory.CreateDirectory(Folder);
            var map = DbfMap(out var dbfFields);
            using (var w = new DbfWriter(FilePath, dbfFields, System.Text.Encoding.UTF8))
            {
                foreach (var v in Records) { SetDbfValues(w.Fields, map, v); w.Write(); }
            }
            stamp = Stamp();
        }
        internal static IField FromDbf(DbfField f)
        {
            var fld = new Field { Name = f.Name, Length = f.Length, Precision = f.Length, Scale = f.NumericScale };
            switch (f.FieldType)
            {
                case DbfType.Character: fld.Type = esriFieldType.esriFieldTypeString; break;
                case DbfType.Date: fld.Type = esriFieldType.esriFieldTypeDate; fld.Length = 8; break;
                case DbfType.Logical: fld.Type = esriFieldType.esriFieldTypeSmallInteger; break;
                case DbfType.Numeric:
                    fld.Type = f.NumericScale > 0 || f.Length > 10 ? esriFieldType.esriFieldTypeDouble
                        : f.Length <= 5 ? esriFieldType.esriFieldTypeSmallInteger : esriFieldType.esriFieldTypeInteger;
                    break;
                default: fld.Type = esriFieldType.esriFieldTypeDouble; break;
            }
            return fld;
        }
        internal static object FromDbfValue(IField field, object value)
        {
            try { return RowValues.ToFieldType(field, value); } catch (COMException) { return DBNull.Value; }
        }
        /// <summary>The dBASE fields of the table's fields (names cut to ten characters) and which field each comes from.</summary>
        internal List<int> DbfMap(out DbfField[] dbfFields)
        {
            var map = new List<int>(); var list = new List<DbfField>();
            var used = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < FieldList.FieldCount; i++)
            {
                var f = FieldList.Field(i);
                if (Computed(i)) continue;
                string name = f.Name.Length > 10 ? f.Name.Substring(0, 10) : f.Name;
                for (int k = 1; used.Contains(name); k++) name = name.Substring(0, Math.Min(name.Length, 10 - k.ToString().Length)) + k;
                DbfField d;
                switch (f.Type)
                {
                    case esriFieldType.esriFieldTypeSmallInteger: d = new DbfNumericInt32Field(name, 5); break;
                    case esriFieldType.esriFieldTypeInteger: d = new DbfNumericInt32Field(name, 10); break;
                    case esriFieldType.esriFieldTypeSingle:
                    case esriFieldType.esriFieldTypeDouble: d = new DbfNumericDoubleField(name, 19, 11); break;
                    case esriFieldType.esriFieldTypeDate: d = new DbfDateField(name); break;
                    case esriFieldType.esriFieldTypeString: d = new DbfCharacterField(name, f.Length > 0 ? Math.Min(f.Length, 254) : 50); break;
                    case esriFieldType.esriFieldTypeGUID:
                    case esriFieldType.esriFieldTypeGlobalID: d = new DbfCharacterField(name, 38); break;
                    default: continue;
                }
                used.Add(name); list.Add(d); map.Add(i);
            }
            dbfFields = list.ToArray();
            if (Ws.IsGdb)
            {
                var cut = Enumerable.Range(0, map.Count).Where(k => list[k].Name != FieldList.Field(map[k]).Name).Select(k => list[k].Name + "\t" + FieldList.Field(map[k]).Name).ToList();
                if (cut.Count > 0) File.WriteAllLines(NamesPath, cut); else if (File.Exists(NamesPath)) File.Delete(NamesPath);
            }
            return map;
        }
        internal void SetDbfValues(DbfFieldCollection fields, List<int> map, object[] v)
        {
            for (int k = 0; k < map.Count; k++)
            {
                var val = v[map[k]];
                var f = fields[k];
                if (val == null || val is DBNull) { f.Value = null; continue; }
                if (f is DbfNumericInt32Field) f.Value = Convert.ToInt32(val);
                else if (f is DbfNumericDoubleField) f.Value = Convert.ToDouble(val);
                else if (f is DbfDateField) f.Value = Convert.ToDateTime(val);
                else { var s = Convert.ToString(val); f.Value = s.Length > f.Length ? s.Substring(0, f.Length) : s; }
            }
        }

        // Rows.
        internal object[] NewValues()
        {
            var v = new object[FieldList.FieldCount];
            for (int i = 0; i < v.Length; i++) v[i] = FieldList.Field(i).DefaultValue ?? DBNull.Value;
            return v;
        }
        internal int NewOid() { Refresh(); return nextOid++; }
        internal virtual Row MakeRow(object[] values) { return new Row(this, values); }
        internal virtual void CheckRecord(object[] values) { }
        /// <summary>Whether a field's values are kept by the class itself (not written to the file).</summary>
        internal virtual bool Computed(int index) { return false; }
        internal void StoreRecord(object[] values)
        {
            Refresh();
            CheckRecord(values);
            int oid = (int)values[OidIndex];
            int i = Records.FindIndex(r => (int)r[OidIndex] == oid);
            var copy = (object[])values.Clone();
            if (i >= 0) Records[i] = copy; else Records.Add(copy);
            if (oid >= nextOid) nextOid = oid + 1;
            Save();
        }
        internal void DeleteRecord(int oid)
        {
            Refresh();
            Records.RemoveAll(r => (int)r[OidIndex] == oid);
            Save();
        }

        /// <summary>The records (not copies) that a filter selects, in order.</summary>
        internal List<object[]> Find(IQueryFilter filter)
        {
            Refresh();
            IEnumerable<object[]> rows = Records;
            string where = filter == null ? null : filter.WhereClause;
            string postfix = filter is IQueryFilterDefinition d ? d.PostfixClause : null;
            string order = null;
            if (!string.IsNullOrWhiteSpace(postfix))
            {
                var m = Regex.Match(postfix, @"ORDER\s+BY\s+(.+)$", RegexOptions.IgnoreCase);
                if (m.Success) order = Sql(m.Groups[1].Value);
            }
            // Where and ORDER BY clauses run as System.Data DataTable expressions after Sql
            // rewrites them, so only what that syntax accepts works here; ArcObjects instead
            // follows the SQL dialect of the data source.
            if (!string.IsNullOrWhiteSpace(where) || order != null) rows = Where(Sql(where ?? ""), order);
            if (filter is ISpatialFilter sf && sf.Geometry != null && this is FeatureClass fc) rows = rows.Where(v => fc.Relates(v, sf)).ToList();
            return rows.ToList();
        }
        /// <summary>Makes a where clause fit System.Data's expressions: "quoted" names in brackets, no UPPER/LOWER.</summary>
        internal static string Sql(string where)
        {
            var sb = new System.Text.StringBuilder();
            bool inString = false;
            for (int i = 0; i < where.Length; i++)
            {
                char c = where[i];
                if (c == '\'') { inString = !inString; sb.Append(c); continue; }
                if (!inString && c == '"') { int j = where.IndexOf('"', i + 1); if (j > i) { sb.Append('[').Append(where, i + 1, j - i - 1).Append(']'); i = j; continue; } }
                sb.Append(c);
            }
            var s = sb.ToString();
            // UPPER, LOWER, UCASE and LCASE are dropped rather than applied, because the DataTable
            // built in Where compares strings without regard to case; a clause that relies on
            // case-sensitive matching gives other rows here than in ArcObjects.
            s = Regex.Replace(s, @"\b(UPPER|LOWER|UCASE|LCASE)\s*\(", "(", RegexOptions.IgnoreCase);
            s = Regex.Replace(s, @"\bdate\s*'([^']*)'", "#$1#", RegexOptions.IgnoreCase);
            s = s.Replace("!=", "<>");
            return s;
        }
        private List<object[]> Where(string where, string order)
        {
            var dt = new DataTable { CaseSensitive = false, Locale = System.Globalization.CultureInfo.InvariantCulture };
            var cols = new List<int>();
            for (int i = 0; i < FieldList.FieldCount; i++)
            {
                var f = FieldList.Field(i);
                Type t;
                switch (f.Type)
                {
                    case esriFieldType.esriFieldTypeSmallInteger: t = typeof(short); break;
                    case esriFieldType.esriFieldTypeInteger: case esriFieldType.esriFieldTypeOID: t = typeof(int); break;
                    case esriFieldType.esriFieldTypeSingle: t = typeof(float); break;
                    case esriFieldType.esriFieldTypeDouble: t = typeof(double); break;
                    case esriFieldType.esriFieldTypeDate: t = typeof(DateTime); break;
                    case esriFieldType.esriFieldTypeString: case esriFieldType.esriFieldTypeGUID: case esriFieldType.esriFieldTypeGlobalID: t = typeof(string); break;
                    default: continue;
                }
                if (dt.Columns.Contains(f.Name)) continue;
                dt.Columns.Add(f.Name, t); cols.Add(i);
            }
            dt.Columns.Add("__row", typeof(int));
            for (int r = 0; r < Records.Count; r++)
            {
                var vals = new object[cols.Count + 1];
                for (int k = 0; k < cols.Count; k++) vals[k] = Records[r][cols[k]];
                vals[cols.Count] = r;
                dt.Rows.Add(vals);
            }
            try
            {
                return dt.Select(where, order).Select(dr => Records[(int)dr["__row"]]).ToList();
            }
            catch (Exception e) when (e is EvaluateException || e is SyntaxErrorException || e is IndexOutOfRangeException || e is InvalidCastException)
            {
                throw new COMException("An invalid SQL statement was used: " + where + " (" + e.Message + ")", unchecked((int)0x80040358));
            }
        }

        // IClass, ITable.
        public IFields Fields { get { Refresh(); return FieldList; } }
        public int FindField(string name) { return Fields.FindField(name); }
        public bool HasOID { get { return true; } }
        public string OIDFieldName { get { return FieldList.Field(OidIndex).Name; } }
        public virtual UID CLSID { get { return new UID { Value = "esriGeoDatabase.Row" }; } }
        public UID EXTCLSID { get { return null; } }
        private readonly Indexes indexes = new Indexes();
        public IIndexes Indexes { get { return indexes; } }
        /// <summary>
        /// An index added here only joins the in-memory list and changes neither the file nor
        /// searches, unlike ArcObjects, which builds an attribute index on disk; DeleteIndex
        /// likewise only removes it from the list.
        /// </summary>
        public void AddIndex(IIndex index) { indexes.List.Add(index); }
        public void DeleteIndex(IIndex index) { indexes.List.Remove(index); }
        public void AddField(IField field)
        {
            Refresh();
            if (FieldList.FindField(field.Name) >= 0) throw new COMException("The field " + field.Name + " already exists.", unchecked((int)0x80040351));
            FieldList.AddField((IField)((IClone)field).Clone());
            for (int i = 0; i < Records.Count; i++)
            {
                var v = Records[i]; System.Array.Resize(ref v, FieldList.FieldCount);
                v[v.Length - 1] = field.DefaultValue ?? DBNull.Value; Records[i] = v;
            }
            Save();
        }
        public void DeleteField(IField field)
        {
            Refresh();
            int k = FieldList.FindField(field.Name);
            if (k < 0) return;
            if (k == OidIndex) throw new COMException("The object ID field cannot be deleted.");
            if (Computed(k)) throw new COMException("The field " + field.Name + " is kept by the geodatabase and cannot be deleted.");
            FieldList.List.RemoveAt(k);
            for (int i = 0; i < Records.Count; i++) Records[i] = Records[i].Where((x, j) => j != k).ToArray();
            SetFields(FieldList);
            Save();
        }
        public IRow CreateRow() { Refresh(); var v = NewValues(); v[OidIndex] = nextOid++; return MakeRow(v); }
        public IRowBuffer CreateRowBuffer() { Refresh(); return MakeRow(NewValues()); }
        public IRow GetRow(int OID)
        {
            Refresh();
            var v = Records.FirstOrDefault(r => (int)r[OidIndex] == OID);
            if (v == null) throw new COMException("A requested row object could not be located.", unchecked((int)0x80040952));
            return MakeRow((object[])v.Clone());
        }
        internal List<object[]> ByIds(object oids)
        {
            Refresh();
            var ids = new List<int>();
            if (oids is System.Collections.IEnumerable e) foreach (var o in e) ids.Add(Convert.ToInt32(o));
            else if (oids != null) ids.Add(Convert.ToInt32(oids));
            return ids.Select(id => Records.FirstOrDefault(r => (int)r[OidIndex] == id)).Where(r => r != null).ToList();
        }
        public ICursor GetRows(object oids, bool recycling) { return new Cursor(this, ByIds(oids), false); }
        /// <summary>
        /// The recycling argument is ignored here and in Update and GetRows, while in ArcObjects
        /// true makes the cursor reuse one row object for each fetch.
        /// </summary>
        public ICursor Search(IQueryFilter queryFilter, bool recycling) { return new Cursor(this, Find(queryFilter), false); }
        public ICursor Update(IQueryFilter queryFilter, bool recycling) { return new Cursor(this, Find(queryFilter), true); }
        /// <summary>
        /// useBuffering is ignored in this stub, while ArcObjects with buffering holds inserted
        /// rows until the cursor is flushed.
        /// </summary>
        public ICursor Insert(bool useBuffering) { Refresh(); return new Cursor(this, null, true); }
        public int RowCount(IQueryFilter queryFilter) { return Find(queryFilter).Count; }
        public void DeleteSearchedRows(IQueryFilter queryFilter)
        {
            var gone = new HashSet<object[]>(Find(queryFilter));
            Records.RemoveAll(gone.Contains);
            Save();
        }
        public void UpdateSearchedRows(IQueryFilter queryFilter, IRowBuffer buffer)
        {
            var b = ((Row)buffer).Values;
            foreach (var v in Find(queryFilter))
                for (int i = 0; i < v.Length; i++) if (i != OidIndex && !(b[i] is DBNull) && b[i] != null) v[i] = b[i];
            Save();
        }
        public ISelectionSet Select(IQueryFilter queryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer)
        {
            // selType and selectionContainer are ignored, so every selection here is a list of
            // OIDs whatever kind ArcObjects was asked for.
            var ids = selOption == esriSelectionOption.esriSelectionOptionEmpty ? new List<object[]>() : Find(queryFilter);
            if (selOption == esriSelectionOption.esriSelectionOptionOnlyOne && ids.Count > 1) ids = ids.Take(1).ToList();
            return new SelectionSet(this, ids.Select(v => (int)v[OidIndex]));
        }

        // IObjectClass, IClassSchemaEdit, ISchemaLock.
        public string AliasName { get { return string.IsNullOrEmpty(alias) ? DatasetName : alias; } }
        /// <summary>
        /// This is always -1 here, even for a table of a geodatabase folder, while ArcObjects gives
        /// a registered geodatabase class its own positive ID.
        /// </summary>
        public int ObjectClassID { get { return -1; } }
        public IEnumRelationshipClass RelationshipClasses(esriRelRole role) { return Ws == null ? new EnumRelationshipClass() : Ws.RelationshipClassesOf(DatasetName, role); }
        /// <summary>
        /// The alias is kept only in this object and is not written to any file, unlike ArcObjects,
        /// which stores it in the geodatabase; AlterFieldAliasName likewise only changes the
        /// in-memory field.
        /// </summary>
        public void AlterAliasName(string name) { alias = name; }
        public void AlterFieldAliasName(string fieldName, string aliasName)
        {
            int i = FieldList.FindField(fieldName);
            if (i >= 0 && FieldList.Field(i) is Field f) f.AliasName = aliasName;
        }
        /// <summary>
        /// Both schema-lock methods do nothing here: ArcObjects takes or releases a lock and throws
        /// when another holder blocks an exclusive one, and it lists current locks rather than
        /// giving null.
        /// </summary>
        public void ChangeSchemaLock(esriSchemaLock schemaLock) { }
        public void GetCurrentSchemaLocks(out IEnumSchemaLockInfo schemaLockInfo) { schemaLockInfo = null; }
        // ISubtypes: in a geodatabase folder kept in the side file <name>.subtypes (SubtypeFile); elsewhere none.
        public bool HasSubtype { get { return SubtypeFile.Read(this).Field != ""; } }
        public int DefaultSubtypeCode
        {
            get { return SubtypeFile.Read(this).Default; }
            set { var s = SubtypeFile.Read(this); s.Default = value; s.Write(this); }
        }
        public string SubtypeFieldName
        {
            get { return SubtypeFile.Read(this).Field; }
            set
            {
                if (!string.IsNullOrEmpty(value) && FindField(value) < 0) throw new COMException("The field " + value + " is not in " + DatasetName + ".", unchecked((int)0x80040205));
                var s = SubtypeFile.Read(this); s.Field = value ?? ""; s.Write(this);
            }
        }
        public int SubtypeFieldIndex { get { var f = SubtypeFile.Read(this).Field; return f == "" ? -1 : FindField(f); } }
        public IEnumSubtype Subtypes { get { var e = new EnumSubtype(); e.Items.AddRange(SubtypeFile.Read(this).Subtypes); return e; } }
        [System.Runtime.CompilerServices.IndexerName("Domain")]
    public IDomain this[int subtypeCode, string fieldName]
    {
        get
        {
            var name = SubtypeFile.Read(this).DomainName(subtypeCode, fieldName);
            if (name != null) return Ws.DomainByName(name);
            int i = FieldList.FindField(fieldName); return i >= 0 ? FieldList.Field(i).Domain : null;
        }
        set
        {
            var s = SubtypeFile.Read(this);
            if (s.Field == "") { int i = FieldList.FindField(fieldName); if (i >= 0 && FieldList.Field(i) is Field f) f.Domain = value; return; }
            if (!s.Subtypes.ContainsKey(subtypeCode) || FindField(fieldName) < 0) throw new COMException("No subtype " + subtypeCode + " or field " + fieldName + " in " + DatasetName + ".", unchecked((int)0x80040205));
            if (value != null && Ws.DomainByName(value.Name) == null) throw new COMException("The domain " + value.Name + " is not in the workspace.", unchecked((int)0x80040205));
            s.Domains.RemoveAll(d => d[0] == subtypeCode.ToString() && string.Equals(d[1], fieldName, StringComparison.OrdinalIgnoreCase));
            if (value != null) s.Domains.Add(new[] { subtypeCode.ToString(), fieldName, value.Name });
            s.Write(this);
        }
    }
    /// <summary>
    /// The subtype code is ignored and the field's own default is returned, unlike ArcObjects,
    /// which gives the default value set for that field in that subtype.
    /// </summary>
    public object get_DefaultValue(int subtypeCode, string fieldName) { int i = FieldList.FindField(fieldName); return i >= 0 ? FieldList.Field(i).DefaultValue : null; }
        public void AddSubtype(int subtypeCode, string subtypeName)
        {
            if (!Ws.IsGdb) return;
            var s = SubtypeFile.Read(this);
            if (s.Field == "") throw new COMException("The subtype field of " + DatasetName + " is not set.", unchecked((int)0x80040205));
            if (s.Subtypes.ContainsKey(subtypeCode)) throw new COMException("The subtype " + subtypeCode + " already exists in " + DatasetName + ".", unchecked((int)0x80040205));
            s.Subtypes[subtypeCode] = subtypeName; s.Write(this);
        }
        public void DeleteSubtype(int subtypeCode)
        {
            var s = SubtypeFile.Read(this);
            s.Subtypes.Remove(subtypeCode); s.Domains.RemoveAll(d => d[0] == subtypeCode.ToString()); s.Write(this);
        }
        public string get_SubtypeName(int subtypeCode) { return SubtypeFile.Read(this).Subtypes.TryGetValue(subtypeCode, out var n) ? n : ""; }

        // IDataset.
        public string Name { get { return DatasetName; } }
        private string browseName;
        public string BrowseName { get { return browseName ?? DatasetName; } set { browseName = value; } }
        public virtual esriDatasetType Type { get { return esriDatasetType.esriDTTable; } }
        public virtual string Category { get { return Ws.IsGdb ? "Table" : "dBASE Table"; } }
        public IWorkspace Workspace { get { return Ws; } }
        public virtual IName FullName { get { return new TableName { Name = DatasetName, WorkspaceName = (IWorkspaceName)Ws.FullName }; } }
        public IEnumDataset Subsets { get { return new EnumDataset(new List<IDataset>()); } }
        public IPropertySet PropertySet { get { return new PropertySet(); } }
        public bool CanCopy() { return true; }
        public bool CanDelete() { return true; }
        public bool CanRename() { return true; }
        internal IEnumerable<string> Files()
        {
            foreach (var f in Directory.GetFiles(Folder, DatasetName + ".*"))
                if (string.Equals(System.IO.Path.GetFileNameWithoutExtension(f), DatasetName, StringComparison.OrdinalIgnoreCase)
                    || System.IO.Path.GetFileName(f).StartsWith(DatasetName + ".shp.", StringComparison.OrdinalIgnoreCase)) yield return f;
        }
        public void Delete()
        {
            foreach (var f in Files().ToList()) File.Delete(f);
            lock (open) open.Remove(FilePath);
            Records.Clear();
        }
        public void Rename(string name)
        {
            lock (open) open.Remove(FilePath);
            foreach (var f in Files().ToList())
                File.Move(f, System.IO.Path.Combine(Folder, name + System.IO.Path.GetFileName(f).Substring(DatasetName.Length)));
            DatasetName = name;
            stamp = Stamp();
            lock (open) open[FilePath] = this;
        }
        public IDataset Copy(string copyName, IWorkspace copyWorkspace)
        {
            var ws = (Workspace)copyWorkspace;
            foreach (var f in Files())
                File.Copy(f, System.IO.Path.Combine(ws.Root, copyName + System.IO.Path.GetFileName(f).Substring(DatasetName.Length)), true);
            return (IDataset)OpenFile(ws, ws.Root, copyName, this is FeatureClass);
        }
        public override string ToString() { return DatasetName; }
    }
}
