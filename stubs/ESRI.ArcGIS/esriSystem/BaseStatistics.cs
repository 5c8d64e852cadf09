// Stand-in for the host's type ESRI.ArcGIS.esriSystem.BaseStatistics: count, sum, minimum, maximum, mean and
// standard deviation of the values added (with the n-1 divisor when Sample is set).
using System;
using System.Collections.Generic;
using System.Linq;

namespace ESRI.ArcGIS.esriSystem
{
    [System.Runtime.InteropServices.ProgId("esriSystem.BaseStatistics")]
    public class BaseStatistics : IGenerateStatistics, IStatisticsResults
    {
        private readonly List<double> values = new List<double>();
        public bool SimpleStats { get; set; } = true;
        public bool Sample { get; set; }
        public void Reset(bool clear) { values.Clear(); }
        public void AddValue(double value) { values.Add(value); }
        /// <summary>
        /// Empty in this stub, unlike the host's class, which finishes the statistics here; the
        /// stub works out each result when read.
        /// </summary>
        public void FinalCompute() { }
        public int Count { get { return values.Count; } }
        public double Sum { get { return values.Sum(); } }
        public double Minimum { get { return values.Count == 0 ? 0 : values.Min(); } }
        public double Maximum { get { return values.Count == 0 ? 0 : values.Max(); } }
        public double Mean { get { return values.Count == 0 ? 0 : values.Average(); } }
        public double StandardDeviation
        {
            get
            {
                int n = Sample ? values.Count - 1 : values.Count;
                if (n <= 0) return 0;
                double m = Mean;
                return Math.Sqrt(values.Sum(v => (v - m) * (v - m)) / n);
            }
        }
    }
}
