// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPFunction2: a geoprocessing tool that also updates its parameters and messages.
// It inherits IGPFunction's members without repeating them, so "Implements IGPFunction2.Name" and "Implements IGPFunction.Name" name one member.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPFunction2 : IGPFunction
    {
        void UpdateParameters(IArray paramvalues, IGPEnvironmentManager pEnvMgr);
        void UpdateMessages(IArray paramvalues, IGPEnvironmentManager pEnvMgr, IGPMessages Messages);
    }
}
