// Stand-in for the host's type ESRI.ArcGIS.esriSystem.GeometricalInterval: class widths growing by a constant
// factor (here 2) from the minimum to the maximum.
namespace ESRI.ArcGIS.esriSystem
{
    public class GeometricalInterval : ClassifyBase
    {
        protected override double[] Breaks(double[] values, int[] freq, int n)
        {
            double min = values[0], max = values[values.Length - 1], total = System.Math.Pow(2, n) - 1;
            var b = new double[n + 1];
            for (int i = 0; i <= n; i++) b[i] = min + (max - min) * (System.Math.Pow(2, i) - 1) / total;
            return b;
        }
    }
}
