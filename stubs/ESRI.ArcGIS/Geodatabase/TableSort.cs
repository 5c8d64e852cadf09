// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.TableSort.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>Sorts the rows of a table (those its filter finds) by a list of fields.</summary>
    [ProgId("esriGeodatabase.TableSort")]
    public class TableSort : ITableSort
    {
        private readonly Dictionary<string, bool> ascending = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
        private List<object[]> sorted;
        public ITable Table { get; set; }
        public IQueryFilter QueryFilter { get; set; }
        public string Fields { get; set; } = "";
        [System.Runtime.CompilerServices.IndexerName("Ascending")]
        public bool this[string field] { get { return !ascending.TryGetValue(field, out var a) || a; } set { ascending[field] = value; } }
        /// <summary>
        /// The trackCancel argument is ignored in this stub, so a sort cannot be cancelled, unlike
        /// the host's, which checks it so the sort can be cancelled.
        /// </summary>
        public void Sort(ITrackCancel trackCancel)
        {
            var t = (Table)Table;
            IEnumerable<object[]> rows = t.Find(QueryFilter);
            IOrderedEnumerable<object[]> ordered = null;
            foreach (var name in (Fields ?? "").Split(',').Select(n => n.Trim()).Where(n => n.Length > 0))
            {
                int i = t.FindField(name);
                if (i < 0) throw new COMException("The sort field " + name + " is not in the table.");
                Func<object[], object> key = v => v[i] is DBNull ? null : v[i];
                bool asc = this[name];
                ordered = ordered == null ? (asc ? rows.OrderBy(key) : rows.OrderByDescending(key)) : (asc ? ordered.ThenBy(key) : ordered.ThenByDescending(key));
            }
            sorted = (ordered ?? rows).ToList();
        }
        public ICursor Rows { get { if (sorted == null) Sort(null); return new Cursor((Table)Table, sorted, false); } }
    }
}
