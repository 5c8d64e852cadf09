// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPParameterClass: a parameter, keeps what is set on it; the one
// implementation of GPParameter (its coclass interface).
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    [ProgId("esriGeoprocessing.GPParameter")]
    public class GPParameterClass : GPParameter
    {
        public string Name { get; set; }
        public string DisplayName { get; set; }
        private IGPValue _value;
        /// <summary>Until one is set, an empty value of the parameter's data type (made on first read).</summary>
        public IGPValue Value
        {
            get { if (_value == null && DataType != null) { try { _value = DataType.CreateValue(""); } catch { } } return _value; }
            set { _value = value; }
        }
        public IGPDataType DataType { get; set; }
        public IGPDomain Domain { get; set; }
        public esriGPParameterDirection Direction { get; set; }
        public esriGPParameterType ParameterType { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Altered { get; set; }
        public bool HasBeenValidated { get; set; }
        public ESRI.ArcGIS.esriSystem.UID ControlCLSID { get; set; }
        /// <summary>The names of the parameters this one depends on.</summary>
        public System.Collections.Generic.List<string> Dependencies { get; } = new System.Collections.Generic.List<string>();
        public void AddDependency(string dependency) { Dependencies.Add(dependency); }
        public string Category { get; set; }
        public int DisplayOrder { get; set; }
    }
}
