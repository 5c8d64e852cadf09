// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPEnvironment: one environment setting.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPEnvironment
    {
        string Name { get; set; }
        IGPValue Value { get; set; }
    }
}
