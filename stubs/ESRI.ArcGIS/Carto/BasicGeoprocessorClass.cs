// Stand-in for the host's type ESRI.ArcGIS.Carto.BasicGeoprocessorClass.
namespace ESRI.ArcGIS.Carto
{
    public class BasicGeoprocessorClass : BasicGeoprocessor { }
}
