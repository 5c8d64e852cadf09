// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.GeoProcessor: keeps its settings, environment values
// and toolboxes; the host's tools themselves are not here, so Execute refuses with the tool's name.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    [ProgId("esriGeoprocessing.GeoProcessor")]
    public class GeoProcessor : IGeoProcessor
    {
        private readonly Dictionary<string, object> env = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private readonly List<string> toolboxes = new List<string>();

        public bool AddOutputsToMap { get; set; } = true;
        public bool OverwriteOutput { get; set; }

        public object GetEnvironmentValue(string environmentName)
        {
            object v;
            return env.TryGetValue(environmentName ?? "", out v) ? v : null;
        }

        public void SetEnvironmentValue(string environmentName, object value) { env[environmentName ?? ""] = value; }

        public void AddToolbox(string toolbox) { if (!toolboxes.Contains(toolbox)) toolboxes.Add(toolbox); }

        /// <summary>The geoprocessing tools of the host are not available here.</summary>
        public IGeoProcessorResult Execute(string name, IVariantArray values, ITrackCancel trackCancel)
        {
            throw new COMException("The geoprocessing tool " + name + " is not available.");
        }

        public IGPMessages GetReturnMessages() { return null; }

        /// <summary>The toolboxes added so far whose names fit the wild card (* and ?).</summary>
        public IGpEnumList ListToolboxes(string wildCard)
        {
            var re = new System.Text.RegularExpressions.Regex("^" + System.Text.RegularExpressions.Regex.Escape(string.IsNullOrEmpty(wildCard) ? "*" : wildCard).Replace("\\*", ".*").Replace("\\?", ".") + "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            return new GpEnumList(toolboxes.FindAll(t => re.IsMatch(t)));
        }
    }
}
