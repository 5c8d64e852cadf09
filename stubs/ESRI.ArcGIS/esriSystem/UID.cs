// Stand-in for the host's type ESRI.ArcGIS.esriSystem.UID.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>A class or interface identifier: a GUID in braces or a ProgID, kept as given.</summary>
    [ProgId("esriSystem.UID"), Guid("78FF7FA1-FB2F-11D1-94A2-080009EEBECB")]
    public class UID : IUID
    {
        public object Value { get; set; }
        public int SubType { get; set; }
        public void Generate() { Value = "{" + Guid.NewGuid().ToString().ToUpperInvariant() + "}"; }
        public override string ToString() { return Convert.ToString(Value); }
    }
}
