// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPString.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPString
    {
        string Value { get; set; }
    }
}
