// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IGenerateStatistics.
namespace ESRI.ArcGIS.esriSystem
{
    public interface IGenerateStatistics
    {
        void Reset(bool clear);
        bool SimpleStats { get; set; }
        bool Sample { get; set; }
        void AddValue(double value);
        void FinalCompute();
    }
}
