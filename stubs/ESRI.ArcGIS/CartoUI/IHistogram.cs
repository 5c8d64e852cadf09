// Stand-in for the host's type ESRI.ArcGIS.CartoUI.IHistogram.
namespace ESRI.ArcGIS.CartoUI
{
    public interface IHistogram
    {
        /// <summary>The distinct values in ascending order (double[]) and how often each occurs (int[]).</summary>
        void GetHistogram(out object doubleArrayValues, out object longArrayFrequencies);
    }
}
