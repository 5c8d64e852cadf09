// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPFunction: a geoprocessing tool.
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPFunction
    {
        string Name { get; }
        string DisplayName { get; }
        IName FullName { get; }
        object GetRenderer(IGPParameter pParam);
        int HelpContext { get; }
        string HelpFile { get; }
        bool IsLicensed();
        string MetadataFile { get; }
        UID DialogCLSID { get; }
        IArray ParameterInfo { get; }
        IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr);
        void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message);
    }
}
