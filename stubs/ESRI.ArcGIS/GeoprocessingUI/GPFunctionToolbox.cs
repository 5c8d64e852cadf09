// Stand-in helper (no host type of its own): the toolbox of a tool that is a function of a registered geoprocessing
// function factory: the factory's name as its path, the factory's alias as its alias.
using ESRI.ArcGIS.Geoprocessing;

namespace ESRI.ArcGIS.GeoprocessingUI
{
    public class GPFunctionToolbox : IGPToolbox
    {
        private readonly IGPFunctionFactory _factory;
        public GPFunctionToolbox(IGPFunctionFactory factory) { _factory = factory; }

        public string PathName { get { return _factory.Name; } }
        public string Alias { get { return _factory.Alias; } }
        /// <summary>Not listed here (no caller enumerates a factory's tools through its toolbox).</summary>
        public IEnumGPTool Tools { get { return null; } }
    }
}
