// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPNumericDomain: a numeric range domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPNumericDomain : IGPDomain
    {
    }
}
