// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.EnumGPNameClass: a list of function names.
namespace ESRI.ArcGIS.Geoprocessing
{
    public class EnumGPNameClass : ESRI.ArcGIS.Geodatabase.IEnumGPName
    {
    }
}
