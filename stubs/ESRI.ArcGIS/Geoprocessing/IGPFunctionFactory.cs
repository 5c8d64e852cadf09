// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory: hands out a toolbox's functions by name.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPFunctionFactory
    {
        string Alias { get; }
        UID CLSID { get; }
        IGPFunction GetFunction(string Name);
        IEnumGPEnvironment GetFunctionEnvironments();
        IGPName GetFunctionName(string Name);
        IEnumGPName GetFunctionNames();
        string Name { get; }
    }
}
