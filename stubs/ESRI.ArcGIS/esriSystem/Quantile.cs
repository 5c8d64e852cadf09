// Stand-in for the host's type ESRI.ArcGIS.esriSystem.Quantile: classes holding about the same number of values.
namespace ESRI.ArcGIS.esriSystem
{
    public class Quantile : ClassifyBase
    {
        protected override double[] Breaks(double[] values, int[] freq, int n)
        {
            double[] all = Expand(values, freq);
            var b = new double[n + 1];
            b[0] = all[0];
            for (int i = 1; i <= n; i++) b[i] = all[System.Math.Max(0, (int)System.Math.Ceiling((double)all.Length * i / n) - 1)];
            return b;
        }
    }
}
