// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPString: a text value.
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    [ProgId("esriGeoprocessing.GPString")]
    public class GPString : IGPString, IGPValue, ESRI.ArcGIS.esriSystem.IClone
    {
        public string Value { get; set; }
        /// <summary>
        /// The data type is null in this stub, unlike ArcObjects, where a string value gives its
        /// string data type.
        /// </summary>
        public virtual IGPDataType DataType { get { return null; } }
        public bool IsEmpty() { return string.IsNullOrEmpty(Value); }
        public void Empty() { Value = null; }
        public string GetAsText() { return Value ?? ""; }
        public IGPMessage SetAsText(string text) { Value = text; return new GPMessage(); }
        // IClone: a value of the same kind with the same text.
        public ESRI.ArcGIS.esriSystem.IClone Clone() { var c = (GPString)System.Activator.CreateInstance(GetType()); c.Value = Value; return c; }
        public void Assign(ESRI.ArcGIS.esriSystem.IClone src) { Value = ((IGPValue)src).GetAsText(); }
        public bool IsEqual(ESRI.ArcGIS.esriSystem.IClone other) { return other is GPString g && g.GetType() == GetType() && g.GetAsText() == GetAsText(); }
        public bool IsIdentical(ESRI.ArcGIS.esriSystem.IClone other) { return ReferenceEquals(this, other); }
    }
}
