// Stands in for Steema.TeeChart.Styles.ValueList: the x or y values of a series.
using System.Collections.Generic;

namespace Steema.TeeChart.Styles
{
    public class ValueList
    {
        internal readonly List<double> Values = new List<double>();
        public string DataMember { get; set; } = "";
        public ValueListOrder Order { get; set; } = ValueListOrder.None;
        public int Count { get { return Values.Count; } }
        public double this[int index] { get { return Values[index]; } set { Values[index] = value; } }
    }
}
