// Stand-in for the host's type ESRI.ArcGIS.esriSystem.NaturalBreaks: Jenks' breaks (least squared deviation
// within classes).
namespace ESRI.ArcGIS.esriSystem
{
    public class NaturalBreaks : ClassifyBase
    {
        protected override double[] Breaks(double[] values, int[] freq, int n)
        {
            double[] d = Expand(values, freq);
            int m = d.Length;
            var lower = new int[m + 1, n + 1];
            var cost = new double[m + 1, n + 1];
            for (int j = 1; j <= n; j++) { lower[1, j] = 1; for (int i = 2; i <= m; i++) cost[i, j] = double.MaxValue; }
            for (int l = 2; l <= m; l++)
            {
                double s = 0, s2 = 0, w = 0, v = 0;
                for (int k = 1; k <= l; k++)
                {
                    int i3 = l - k + 1;
                    double val = d[i3 - 1];
                    s += val; s2 += val * val; w++;
                    v = s2 - s * s / w;
                    if (i3 > 1)
                        for (int j = 2; j <= n; j++)
                            if (cost[l, j] >= v + cost[i3 - 1, j - 1]) { lower[l, j] = i3; cost[l, j] = v + cost[i3 - 1, j - 1]; }
                }
                lower[l, 1] = 1; cost[l, 1] = v;
            }
            var b = new double[n + 1];
            b[0] = d[0]; b[n] = d[m - 1];
            int kk = m;
            for (int j = n; j >= 2; j--) { int id = lower[kk, j] - 2; b[j - 1] = d[id]; kk = lower[kk, j] - 1; }
            return b;
        }
    }
}
