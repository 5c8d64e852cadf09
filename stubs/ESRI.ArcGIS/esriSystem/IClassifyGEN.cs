// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IClassifyGEN.
namespace ESRI.ArcGIS.esriSystem
{
    public interface IClassifyGEN
    {
        /// <summary>Classifies a histogram (doubleArrayValues ascending, longArrayFrequencies counts) into numClasses.</summary>
        void Classify(object doubleArrayValues, object longArrayFrequencies, ref int numClasses);
        /// <summary>double[]: the lower bound, then the upper bound of each class.</summary>
        object ClassBreaks { get; }
    }
}
