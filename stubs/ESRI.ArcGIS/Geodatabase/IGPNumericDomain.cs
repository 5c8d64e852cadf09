// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPNumericDomain: a numeric range domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPNumericDomain : IGPDomain
    {
        double LowLimit { get; set; }
        bool LowLimitInclusive { get; set; }
        void SetHighLimit(bool inclusive, double highLimit);
    }
}
