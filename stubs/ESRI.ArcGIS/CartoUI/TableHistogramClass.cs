// Stand-in for the host's type ESRI.ArcGIS.CartoUI.TableHistogramClass: the histogram of a numeric field of a
// table (rows whose value is null or not numeric are left out).
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.CartoUI
{
    [System.Runtime.InteropServices.ProgId("esriCartoUI.TableHistogram")]
    public class TableHistogramClass : ITableHistogram, IHistogram
    {
        public ITable Table { get; set; }
        public string Field { get; set; } = "";

        public void GetHistogram(out object doubleArrayValues, out object longArrayFrequencies)
        {
            var counts = new SortedDictionary<double, int>();
            int index = Table.FindField(Field);
            if (index < 0) throw new ArgumentException("Field " + Field + " not found.");
            ICursor cursor = Table.Search(null, false);
            for (IRow row = cursor.NextRow(); row != null; row = cursor.NextRow())
            {
                double d;
                object v = row[index];
                if (v == null || v is DBNull || !double.TryParse(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out d)) continue;
                int n; counts.TryGetValue(d, out n); counts[d] = n + 1;
            }
            doubleArrayValues = counts.Keys.ToArray();
            longArrayFrequencies = counts.Values.ToArray();
        }
    }
}
