// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPCodedValueDomain: a parameter domain of named values.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPCodedValueDomain : IGPDomain
    {
        void AddCode(IGPValue Value, string Name);
        void AddStringCode(string Value, string Name);
        int CodeCount { get; }
        /// <summary>The value of the code at the index (VB callers write Value(i)).</summary>
        IGPValue Value(int index);
        /// <summary>The name of the code at the index.</summary>
        string Name(int index);
    }
}
