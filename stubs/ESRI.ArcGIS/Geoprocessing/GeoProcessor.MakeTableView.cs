// Stand-in for the host's geoprocessing tool MakeTableView (data management) of ESRI.ArcGIS.Geoprocessing.GeoProcessor,
// with the table view it makes.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public partial class GeoProcessor
    {
        /// <summary>MakeTableView (in_table, out_view, where_clause): a view of the table's rows the where clause
        /// selects, kept by its name for the tools that name it later (a view of that name is replaced).</summary>
        private IGeoProcessorResult ToolMakeTableView(string name, IVariantArray values)
        {
            var input = InputTable(name, values, 0);
            string view = Text(values, 1).Trim();
            if (view.Length == 0) throw Failure(name, "No output view name is given.");
            // The field_info argument after the where clause is not read, so the view keeps all
            // its table's fields, unlike the host tool's; a bad where clause fails only when the
            // view is first searched, where the host tool fails here.
            lock (Views) Views[view] = new TableView(input is TableView v ? v.Table : input, And(input is TableView w ? w.Where : "", Text(values, 2)));
            return Done(name);
        }

        private static string And(string a, string b)
        {
            a = (a ?? "").Trim(); b = (b ?? "").Trim();
            return a.Length == 0 ? b : b.Length == 0 ? a : "(" + a + ") AND (" + b + ")";
        }

        /// <summary>A table view: the rows of its table that its where clause selects; what is written goes to the table.</summary>
        private sealed class TableView : ITable
        {
            internal readonly ITable Table;
            internal readonly string Where;
            internal TableView(ITable table, string where) { Table = table; Where = where; }
            private IQueryFilter Filter(IQueryFilter filter)
            {
                if (Where.Length == 0) return filter;
                var f = filter == null ? new QueryFilter() : (IQueryFilter)((IClone)filter).Clone();
                f.WhereClause = And(Where, f.WhereClause);
                return f;
            }
            public IRow CreateRow() { return Table.CreateRow(); }
            public IRow GetRow(int OID) { return Table.GetRow(OID); }
            public ICursor GetRows(object oids, bool recycling) { return Table.GetRows(oids, recycling); }
            public IRowBuffer CreateRowBuffer() { return Table.CreateRowBuffer(); }
            public ICursor Search(IQueryFilter queryFilter, bool recycling) { return Table.Search(Filter(queryFilter), recycling); }
            public ICursor Update(IQueryFilter queryFilter, bool recycling) { return Table.Update(Filter(queryFilter), recycling); }
            public ICursor Insert(bool useBuffering) { return Table.Insert(useBuffering); }
            public int RowCount(IQueryFilter queryFilter) { return Table.RowCount(Filter(queryFilter)); }
            public void DeleteSearchedRows(IQueryFilter queryFilter) { Table.DeleteSearchedRows(Filter(queryFilter)); }
            public void UpdateSearchedRows(IQueryFilter queryFilter, IRowBuffer buffer) { Table.UpdateSearchedRows(Filter(queryFilter), buffer); }
            public ISelectionSet Select(IQueryFilter queryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer) { return Table.Select(Filter(queryFilter), selType, selOption, selectionContainer); }
            public IFields Fields { get { return Table.Fields; } }
            public int FindField(string name) { return Table.FindField(name); }
            public bool HasOID { get { return Table.HasOID; } }
            public string OIDFieldName { get { return Table.OIDFieldName; } }
            public UID CLSID { get { return Table.CLSID; } }
            public UID EXTCLSID { get { return Table.EXTCLSID; } }
            public IIndexes Indexes { get { return Table.Indexes; } }
            public void AddField(IField field) { Table.AddField(field); }
            public void DeleteField(IField field) { Table.DeleteField(field); }
            public void AddIndex(IIndex index) { Table.AddIndex(index); }
            public void DeleteIndex(IIndex index) { Table.DeleteIndex(index); }
        }
    }
}
