// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPName: the name of a geoprocessing function in its factory.
using ESRI.ArcGIS.Geoprocessing;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPName
    {
        string Name { get; set; }
        string Category { get; set; }
        string DisplayName { get; set; }
        string Description { get; set; }
        IGPFunctionFactory Factory { get; set; }
    }
}
