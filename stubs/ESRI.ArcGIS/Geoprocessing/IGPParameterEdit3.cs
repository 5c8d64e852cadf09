// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3: a parameter's write side with its category and dependencies.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPParameterEdit3 : IGPParameterEdit
    {
        ESRI.ArcGIS.esriSystem.UID ControlCLSID { get; set; }
        void AddDependency(string dependency);
        string Category { get; set; }
        int DisplayOrder { get; set; }
    }
}
