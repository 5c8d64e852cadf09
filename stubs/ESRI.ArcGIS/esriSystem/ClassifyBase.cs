// Stand-in helper for the host's classification classes (EqualInterval, Quantile, NaturalBreaks,
// GeometricalInterval): holds the histogram and the breaks; each class computes its breaks.
using System;
using System.Collections.Generic;
using System.Linq;

namespace ESRI.ArcGIS.esriSystem
{
    public abstract class ClassifyBase : IClassifyGEN
    {
        private double[] breaks = new double[0];
        public object ClassBreaks { get { return breaks; } }

        public void Classify(object doubleArrayValues, object longArrayFrequencies, ref int numClasses)
        {
            double[] values = ((System.Collections.IEnumerable)doubleArrayValues).Cast<object>().Select(Convert.ToDouble).ToArray();
            int[] freq = ((System.Collections.IEnumerable)longArrayFrequencies).Cast<object>().Select(Convert.ToInt32).ToArray();
            if (values.Length == 0 || numClasses < 1) { breaks = new double[0]; return; }
            numClasses = Math.Min(numClasses, values.Length);
            breaks = Breaks(values, freq, numClasses);
        }

        /// <summary>numClasses + 1 values: the minimum, then each class's upper bound (the last is the maximum).</summary>
        protected abstract double[] Breaks(double[] values, int[] freq, int numClasses);

        /// <summary>Every value repeated by its frequency, ascending.</summary>
        protected static double[] Expand(double[] values, int[] freq)
        {
            var all = new List<double>();
            for (int i = 0; i < values.Length; i++) for (int k = 0; k < Math.Max(1, freq[i]); k++) all.Add(values[i]);
            return all.ToArray();
        }
    }
}
