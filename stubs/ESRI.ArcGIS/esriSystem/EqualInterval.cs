// Stand-in for the host's type ESRI.ArcGIS.esriSystem.EqualInterval: classes of equal width.
namespace ESRI.ArcGIS.esriSystem
{
    public class EqualInterval : ClassifyBase
    {
        protected override double[] Breaks(double[] values, int[] freq, int n)
        {
            double min = values[0], max = values[values.Length - 1];
            var b = new double[n + 1];
            for (int i = 0; i <= n; i++) b[i] = min + (max - min) * i / n;
            return b;
        }
    }
}
