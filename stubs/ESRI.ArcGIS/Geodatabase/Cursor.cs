// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.Cursor.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A cursor over rows found by a filter (search or update) or one that inserts rows.</summary>
    public class Cursor : ICursor, IFeatureCursor
    {
        private readonly Table table;
        private readonly List<object[]> found;
        private readonly bool update;
        private int position;
        private Row current;
        internal Cursor(Table table, List<object[]> found, bool update) { this.table = table; this.found = found; this.update = update; }
        public IFields Fields { get { return table.Fields; } }
        public int FindField(string name) { return table.FindField(name); }
        public IRow NextRow()
        {
            if (found == null || position >= found.Count) { current = null; return null; }
            // Each call gives a new row over a copy of the values, unlike a recycling ArcObjects
            // cursor, which reuses one row object.
            current = table.MakeRow((object[])found[position++].Clone());
            return current;
        }
        public IFeature NextFeature() { return (IFeature)NextRow(); }
        public object InsertRow(IRowBuffer buffer)
        {
            var values = (object[])((Row)buffer).Values.Clone();
            values[table.OidIndex] = table.NewOid();
            table.StoreRecord(values);
            return values[table.OidIndex];
        }
        public object InsertFeature(IFeatureBuffer buffer) { return InsertRow(buffer); }
        public void UpdateRow(IRow row)
        {
            if (!update) throw new COMException("The cursor is not an update cursor.");
            ((Row)row).Store();
        }
        public void UpdateFeature(IFeature feature) { UpdateRow(feature); }
        public void DeleteRow()
        {
            if (!update || current == null) throw new COMException("There is no current row to delete.");
            table.DeleteRecord(current.OID);
        }
        public void DeleteFeature() { DeleteRow(); }
        /// <summary>
        /// This is empty because InsertRow stores at once, whereas a buffering ArcObjects insert
        /// cursor holds rows until Flush.
        /// </summary>
        public void Flush() { }
    }
}
