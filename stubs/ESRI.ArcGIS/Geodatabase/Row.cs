// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.Row.
using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A row of a table: its own copy of the values until Store writes them into the table (and file).</summary>
    public class Row : IRow, IObject, IRowBuffer, IRowSubtypes
    {
        internal readonly Table Owner;
        internal readonly object[] Values;
        internal Row(Table owner, object[] values) { Owner = owner; Values = values; }
        public IFields Fields { get { return Owner.Fields; } }
        [System.Runtime.CompilerServices.IndexerName("Value")]
        public object this[int index]
        {
            get
            {
                if (index < 0 || index >= Values.Length) throw new COMException("The field index " + index + " is out of range.");
                return Values[index];
            }
            set
            {
                if (index < 0 || index >= Values.Length) throw new COMException("The field index " + index + " is out of range.");
                if (index == Owner.OidIndex) return;
                Values[index] = RowValues.ToFieldType(Owner.Fields.Field(index), value);
            }
        }
        /// <summary>
        /// HasOID is fixed to true in this stub, even for a table with no OID field, whose rows
        /// then give an OID of -1. ArcObjects gives false for such rows.
        /// </summary>
        public bool HasOID { get { return true; } }
        public int OID { get { return Owner.OidIndex >= 0 && Values[Owner.OidIndex] is int i ? i : -1; } }
        public ITable Table { get { return Owner; } }
        public IObjectClass Class { get { return Owner; } }
        public int SubtypeCode { get; set; }
        /// <summary>Puts each field's default value into the row.</summary>
        public void InitDefaultValues()
        {
            for (int i = 0; i < Values.Length; i++)
            {
                var d = Owner.Fields.Field(i).DefaultValue;
                if (i != Owner.OidIndex && d != null) Values[i] = d;
            }
        }
        public void Store() { Owner.StoreRecord(Values); }
        public void Delete() { Owner.DeleteRecord(OID); }
    }
}
