// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.GeoProcessorClass.
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GeoProcessorClass : GeoProcessor { }
}
