// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.RelQueryTable: the table a joined layer displays (its
// IDisplayTable.DisplayTable), read only.
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>The rows of a source table, each with the row of every joined table whose key (the relationship's
    /// OriginForeignKey) holds the source row's value of OriginPrimaryKey (none: no values, a left outer join); the
    /// fields are named "table.field", a field is also found by its own name.</summary>
    public class RelQueryTable : ITable, IRelQueryTable
    {
        private readonly ITable source;
        private readonly List<IRelationshipClass> joins;
        private readonly Fields fields = new Fields();

        public RelQueryTable(ITable source, IEnumerable<IRelationshipClass> joins)
        {
            this.source = source;
            this.joins = joins.ToList();
            foreach (var t in Tables()) AddFields(t);
        }

        private void AddFields(ITable table)
        {
            string prefix = ((IDataset)table).Name + ".";
            for (int i = 0; i < table.Fields.FieldCount; i++)
            {
                var f = (IFieldEdit)((IClone)table.Fields.Field(i)).Clone();
                f.Name_2 = prefix + table.Fields.Field(i).Name;
                fields.AddField((IField)f);
            }
        }

        public ITable SourceTable { get { return source; } }
        public ITable DestinationTable { get { return joins.Count == 0 ? null : (ITable)joins[joins.Count - 1].DestinationClass; } }
        public IFields Fields { get { return fields; } }

        /// <summary>The field of that "table.field" name, else the first of that name in any table (-1: none).</summary>
        public int FindField(string name)
        {
            int dot = name.LastIndexOf('.');
            for (int pass = dot > 0 ? 0 : 1; pass < 2; pass++)
            {
                int offset = 0;
                foreach (var t in Tables())
                {
                    int i = pass == 1 || string.Equals(((IDataset)t).Name, name.Substring(0, dot), StringComparison.OrdinalIgnoreCase) ? t.FindField(name.Substring(dot + 1)) : -1;
                    if (i >= 0) return offset + i;
                    offset += t.Fields.FieldCount;
                }
            }
            return -1;
        }

        private IEnumerable<ITable> Tables() { return new[] { source }.Concat(joins.Select(j => (ITable)j.DestinationClass)); }

        public bool HasOID { get { return source.HasOID; } }
        public string OIDFieldName { get { return ((IDataset)source).Name + "." + source.OIDFieldName; } }

        /// <summary>The source rows the filter finds, joined.</summary>
        public ICursor Search(IQueryFilter queryFilter, bool recycling)
        {
            var lookups = new List<Dictionary<string, IRow>>();
            foreach (var j in joins)
            {
                var table = (ITable)j.DestinationClass;
                int k = table.FindField(j.OriginForeignKey);
                var d = new Dictionary<string, IRow>();
                var c = table.Search(null, false);
                for (var r = c.NextRow(); r != null; r = c.NextRow())
                {
                    var key = r[k];
                    if (!(key is DBNull) && key != null && !d.ContainsKey(Convert.ToString(key))) d[Convert.ToString(key)] = r;
                }
                lookups.Add(d);
            }
            var keys = joins.Select(j => source.FindField(j.OriginPrimaryKey)).ToArray();
            var rows = new List<IRow>();
            // The filter reaches only the source table, before any joined values are added, so its
            // where clause cannot test a joined field as it can on a RelQueryTable in ArcObjects.
            var sc = source.Search(queryFilter, false);
            for (var r = sc.NextRow(); r != null; r = sc.NextRow())
            {
                var values = new List<object>();
                for (int i = 0; i < source.Fields.FieldCount; i++) values.Add(r[i]);
                // Every source row is kept, matched or not, while the RelQueryTableFactory of
                // ArcObjects can also open an inner join that drops unmatched rows.
                for (int j = 0; j < joins.Count; j++)
                {
                    IRow match = null;
                    var key = r[keys[j]];
                    if (!(key is DBNull) && key != null) lookups[j].TryGetValue(Convert.ToString(key), out match);
                    var dest = ((ITable)joins[j].DestinationClass).Fields;
                    for (int i = 0; i < dest.FieldCount; i++) values.Add(match == null ? DBNull.Value : match[i]);
                }
                // Each joined row is a new object whatever recycling says, while a recycling
                // cursor in ArcObjects hands back one reused row object on each NextRow.
                rows.Add(new JoinedRow(this, r.OID, values.ToArray()));
            }
            return new JoinedCursor(this, rows);
        }

        private static NotSupportedException ReadOnly() { return new NotSupportedException("The joined table is read only."); }
        public IRow CreateRow() { throw ReadOnly(); }
        /// <summary>
        /// GetRow throws here, while a RelQueryTable in ArcObjects returns the joined row of that
        /// object ID.
        /// </summary>
        public IRow GetRow(int OID) { throw ReadOnly(); }
        public ICursor GetRows(object oids, bool recycling) { throw ReadOnly(); }
        public IRowBuffer CreateRowBuffer() { throw ReadOnly(); }
        public ICursor Update(IQueryFilter queryFilter, bool recycling) { throw ReadOnly(); }
        public ICursor Insert(bool useBuffering) { throw ReadOnly(); }
        public int RowCount(IQueryFilter queryFilter) { return source.RowCount(queryFilter); }
        public void DeleteSearchedRows(IQueryFilter queryFilter) { throw ReadOnly(); }
        public void UpdateSearchedRows(IQueryFilter queryFilter, IRowBuffer buffer) { throw ReadOnly(); }
        /// <summary>
        /// Select throws here, while a RelQueryTable in ArcObjects gives a selection set of its
        /// rows.
        /// </summary>
        public ISelectionSet Select(IQueryFilter queryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer) { throw ReadOnly(); }
        public UID CLSID { get { return source.CLSID; } }
        public UID EXTCLSID { get { return source.EXTCLSID; } }
        public IIndexes Indexes { get { return source.Indexes; } }
        public void AddField(IField field) { throw ReadOnly(); }
        public void DeleteField(IField field) { throw ReadOnly(); }
        public void AddIndex(IIndex index) { throw ReadOnly(); }
        public void DeleteIndex(IIndex index) { throw ReadOnly(); }

        /// <summary>A joined row: the source row's object ID and the values of all fields.</summary>
        private sealed class JoinedRow : IRow
        {
            private readonly RelQueryTable owner;
            private readonly object[] values;
            internal JoinedRow(RelQueryTable owner, int oid, object[] values) { this.owner = owner; OID = oid; this.values = values; }
            public IFields Fields { get { return owner.fields; } }
            [System.Runtime.CompilerServices.IndexerName("Value")]
            public object this[int index]
            {
                get
                {
                    if (index < 0 || index >= values.Length) throw new System.Runtime.InteropServices.COMException("The field index " + index + " is out of range.");
                    return values[index];
                }
                set { throw ReadOnly(); }
            }
            public bool HasOID { get { return true; } }
            public int OID { get; private set; }
            public ITable Table { get { return owner; } }
            public void Store() { throw ReadOnly(); }
            public void Delete() { throw ReadOnly(); }
        }

        /// <summary>A cursor over the joined rows found.</summary>
        private sealed class JoinedCursor : ICursor
        {
            private readonly RelQueryTable owner;
            private readonly List<IRow> rows;
            private int position;
            internal JoinedCursor(RelQueryTable owner, List<IRow> rows) { this.owner = owner; this.rows = rows; }
            public IFields Fields { get { return owner.fields; } }
            public int FindField(string name) { return owner.FindField(name); }
            public IRow NextRow() { return position < rows.Count ? rows[position++] : null; }
            public object InsertRow(IRowBuffer buffer) { throw ReadOnly(); }
            public void UpdateRow(IRow row) { throw ReadOnly(); }
            public void DeleteRow() { throw ReadOnly(); }
            public void Flush() { }
        }
    }
}
