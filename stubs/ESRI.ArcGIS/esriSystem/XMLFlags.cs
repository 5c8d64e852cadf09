// Stand-in for the host's type ESRI.ArcGIS.esriSystem.XMLFlags.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>Named on/off flags for XML serialization (kept; the stand-in writes one plain form whatever they say).</summary>
    [ProgId("esriSystem.XMLFlags")]
    public class XMLFlags : IXMLFlags
    {
        private readonly Dictionary<string, bool> flags = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
        public void SetFlag(string flag, bool value) { flags[flag] = value; }
        public bool GetFlag(string flag) { bool v; return flags.TryGetValue(flag, out v) && v; }
    }
}
