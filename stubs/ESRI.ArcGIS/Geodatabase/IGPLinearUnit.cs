// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPLinearUnit: a linear unit value.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPLinearUnit : IGPValue
    {
        double Value { get; set; }
        ESRI.ArcGIS.esriSystem.esriUnits Units { get; set; }
    }
}
