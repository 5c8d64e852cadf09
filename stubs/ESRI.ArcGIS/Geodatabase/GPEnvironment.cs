// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPEnvironment: one environment setting, keeping its name and value
// (an empty text value until one is set).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPEnvironment : IGPEnvironment
    {
        public string Name { get; set; }
        public IGPValue Value { get; set; } = new ESRI.ArcGIS.Geoprocessing.GPString();
    }
}
