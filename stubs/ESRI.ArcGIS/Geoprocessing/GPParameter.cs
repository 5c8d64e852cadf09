// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPParameter: as in the host's interop, the coclass interface of
// GPParameterClass (the one implementation), so `New GPParameter` makes a GPParameterClass and either name takes the
// other's objects. Its members repeat the class's, so a variable of this type reaches each without ambiguity.
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    [ComImport, Guid("8b5c6e1d-3f2a-4c9e-9d71-0a6b2e4f5c13"), CoClass(typeof(GPParameterClass))]
    public interface GPParameter : IGPParameter, IGPParameterEdit, IGPParameterEdit3, IGPParameter3, IGPParameter2
    {
        new string Name { get; set; }
        new string DisplayName { get; set; }
        new IGPValue Value { get; set; }
        new IGPDataType DataType { get; set; }
        new IGPDomain Domain { get; set; }
        new esriGPParameterDirection Direction { get; set; }
        new esriGPParameterType ParameterType { get; set; }
        new bool Enabled { get; set; }
        new bool Altered { get; set; }
        new bool HasBeenValidated { get; set; }
        new ESRI.ArcGIS.esriSystem.UID ControlCLSID { get; set; }
        System.Collections.Generic.List<string> Dependencies { get; }
        new void AddDependency(string dependency);
        new string Category { get; set; }
        new int DisplayOrder { get; set; }
    }
}
