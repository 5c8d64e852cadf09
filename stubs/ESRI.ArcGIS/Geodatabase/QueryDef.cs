// Stand-in for the host's ESRI.ArcGIS.Geodatabase.QueryDef (made by IFeatureWorkspace.CreateQueryDef): a query on one
// table of the workspace. Evaluate gives the rows that fit the where clause; when the sub fields are aggregates
// (MIN(f), MAX(f), SUM(f), AVG(f), COUNT(f)), one row of their values in that order.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;

namespace ESRI.ArcGIS.Geodatabase
{
    public class QueryDef : IQueryDef
    {
        private readonly IFeatureWorkspace _workspace;
        internal QueryDef(IFeatureWorkspace workspace) { _workspace = workspace; }

        public string Tables { get; set; }
        public string SubFields { get; set; } = "*";
        public string WhereClause { get; set; } = "";

        public ICursor Evaluate()
        {
            // Tables goes whole to OpenTable as a single table name, while IQueryDef in ArcObjects
            // takes a comma-separated list of tables and joins them.
            var table = (Table)_workspace.OpenTable(Tables);
            var filter = new QueryFilter { WhereClause = WhereClause ?? "" };
            string[] items = (SubFields ?? "*").Split(',');
            var aggs = new List<Match>();
            foreach (var s in items)
            {
                // COUNT(*) and aggregates of expressions miss this pattern, so the whole list is
                // searched as plain subfields and gives rows, where a database would give one
                // aggregate row.
                var m = Regex.Match(s.Trim(), @"^(MIN|MAX|SUM|AVG|COUNT)\s*\(\s*(\w+)\s*\)$", RegexOptions.IgnoreCase);
                if (!m.Success) { filter.SubFields = SubFields; return table.Search(filter, false); }
                aggs.Add(m);
            }
            var values = new object[aggs.Count];
            var counts = new int[aggs.Count];
            var cursor = table.Search(filter, false);
            for (var row = cursor.NextRow(); row != null; row = cursor.NextRow())
                for (int i = 0; i < aggs.Count; i++)
                {
                    object v = row[table.FindField(aggs[i].Groups[2].Value)];
                    if (v == null || v is DBNull) continue;
                    double d = Convert.ToDouble(v, CultureInfo.InvariantCulture);
                    double cur = values[i] == null ? double.NaN : (double)values[i];
                    switch (aggs[i].Groups[1].Value.ToUpperInvariant())
                    {
                        case "MIN": values[i] = values[i] == null ? d : Math.Min(cur, d); break;
                        case "MAX": values[i] = values[i] == null ? d : Math.Max(cur, d); break;
                        default: values[i] = (values[i] == null ? 0.0 : cur) + d; break;
                    }
                    counts[i]++;
                }
            for (int i = 0; i < aggs.Count; i++)
            {
                string op = aggs[i].Groups[1].Value.ToUpperInvariant();
                if (op == "COUNT") values[i] = counts[i];
                else if (op == "AVG" && counts[i] > 0) values[i] = (double)values[i] / counts[i];
            }
            return new Cursor(table, new List<object[]> { values }, false);
        }
    }
}
