// Stand-in for the host's type ESRI.ArcGIS.esriSystem.StatisticsResults.
using System;
using System.Collections.Generic;
using System.Linq;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>Count, sum, minimum, maximum, mean and standard deviation of a list of numbers.</summary>
    public class StatisticsResults : IStatisticsResults
    {
        private readonly List<double> values;
        public StatisticsResults(IEnumerable<double> values) { this.values = values.ToList(); }
        public int Count { get { return values.Count; } }
        public double Sum { get { return values.Sum(); } }
        public double Minimum { get { return values.Count == 0 ? 0 : values.Min(); } }
        public double Maximum { get { return values.Count == 0 ? 0 : values.Max(); } }
        public double Mean { get { return values.Count == 0 ? 0 : values.Average(); } }
        public double StandardDeviation
        {
            get { if (values.Count == 0) return 0; double m = Mean; return Math.Sqrt(values.Sum(v => (v - m) * (v - m)) / values.Count); }
        }
    }
}
