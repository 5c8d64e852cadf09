// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.DataStatistics.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>Statistics and unique values of one field over the rows of a cursor (read once, when first asked).</summary>
    [ProgId("esriGeodatabase.DataStatistics")]
    [System.Runtime.InteropServices.Guid("BF64319C-9062-11D2-AE71-080009EC732A")]
    public class DataStatistics : IDataStatistics
    {
        private List<object> values;
        private ICursor cursor;
        public string Field { get; set; }
        public ICursor Cursor { get { return cursor; } set { cursor = value; values = null; } }
        private List<object> Values
        {
            get
            {
                if (values != null) return values;
                values = new List<object>();
                if (cursor == null) return values;
                int i = cursor.FindField(Field);
                if (i < 0) throw new COMException("The field " + Field + " is not in the cursor.");
                for (var row = cursor.NextRow(); row != null; row = cursor.NextRow())
                {
                    var v = row[i];
                    if (v != null && !(v is DBNull)) values.Add(v);
                }
                return values;
            }
        }
        public IStatisticsResults Statistics
        {
            get { return new StatisticsResults(Values.Select(v => Convert.ToDouble(v, CultureInfo.InvariantCulture))); }
        }
        public System.Collections.IEnumerator UniqueValues { get { return Values.Distinct().OrderBy(v => v).ToList().GetEnumerator(); } }
        public int UniqueValueCount { get { return Values.Distinct().Count(); } }
    }
}
