// Stand-in helper (no host type of its own): a toolbox tool that is a geoprocessing function of a registered factory;
// it validates and executes through the function (ParameterInfo, Validate, Execute).
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;

namespace ESRI.ArcGIS.GeoprocessingUI
{
    public class GPFunctionTool : IGPTool
    {
        private readonly IGPFunction _function;
        private readonly IGPFunctionFactory _factory;
        public GPFunctionTool(IGPFunction function, string name) { _function = function; Name = name; }
        /// <summary>A tool of that factory: its toolbox is the factory's.</summary>
        public GPFunctionTool(IGPFunction function, string name, IGPFunctionFactory factory) : this(function, name) { _factory = factory; }

        public string Name { get; set; }
        public IGPToolbox Toolbox { get { return _factory == null ? null : new GPFunctionToolbox(_factory); } }
        public string PathName { get { return Name; } }
        public IGPFunction Function { get { return _function; } }

        public IArray ParameterInfo { get { return _function.ParameterInfo; } }
        public IGPMessages Validate(IArray values, bool updateValues, IGPEnvironmentManager envMgr) { return _function.Validate(values, updateValues, envMgr); }
        public void Execute(IArray values, ITrackCancel trackCancel, IGPEnvironmentManager envMgr, IGPMessages messages) { _function.Execute(values, trackCancel, envMgr, messages); }
    }
}
