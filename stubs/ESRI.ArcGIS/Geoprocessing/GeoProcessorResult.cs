// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.GeoProcessorResult: the messages of a tool's run.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GeoProcessorResult : IGeoProcessorResult
    {
        private readonly IGPMessages messages;
        public GeoProcessorResult(IGPMessages messages) { this.messages = messages ?? new GPMessages(); }
        public int MaxSeverity { get { return (int)messages.MaxSeverity; } }
        public int MessageCount { get { return messages.Count; } }
        public object GetOutput(int index) { return null; }
        public string GetMessage(int index) { return messages.GetMessage(index)?.Description; }
        public object ReturnValue { get { return null; } }
        public IGPMessages GetResultMessages() { return messages; }
    }
}
