// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.SelectionSet.
using System;
using System.Collections.Generic;
using System.Linq;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A set of object IDs of one table.</summary>
    public class SelectionSet : ISelectionSet2
    {
        private readonly Table table;
        internal readonly List<int> Ids;
        internal SelectionSet(Table table, IEnumerable<int> ids) { this.table = table; Ids = ids.Distinct().ToList(); }
        public int Count { get { return Ids.Count; } }
        public IEnumIDs IDs { get { return new EnumIDs(new List<int>(Ids)); } }
        public ITable Target { get { return table; } }
        public void Add(int OID) { if (!Ids.Contains(OID)) Ids.Add(OID); }
        /// <summary>
        /// Here and in RemoveList, count is ignored and only the one ID at OIDList is used, unlike
        /// ArcObjects, which takes count IDs from the array starting there.
        /// </summary>
        public void AddList(int count, ref int OIDList) { Add(OIDList); }
        public void RemoveList(int count, ref int OIDList) { Ids.Remove(OIDList); }
        public void Search(IQueryFilter queryFilter, bool recycling, out ICursor cursor)
        {
            cursor = new Cursor(table, table.Find(queryFilter).FindAll(v => Ids.Contains((int)v[table.OidIndex])), false);
        }
        public void Update(IQueryFilter queryFilter, bool recycling, out ICursor cursor)
        {
            cursor = new Cursor(table, table.Find(queryFilter).FindAll(v => Ids.Contains((int)v[table.OidIndex])), true);
        }
        public void Refresh() { }
        public ISelectionSet Select(IQueryFilter queryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer)
        {
            var ids = table.Find(queryFilter).Select(v => (int)v[table.OidIndex]).Where(Ids.Contains);
            return new SelectionSet(table, selOption == esriSelectionOption.esriSelectionOptionEmpty ? new int[0] : ids);
        }
    }
}
