// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.GeoProcessorResult: the messages of a tool's run.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GeoProcessorResult : IGeoProcessorResult
    {
        private readonly IGPMessages messages;
        private readonly object[] outputs;
        public GeoProcessorResult(IGPMessages messages) { this.messages = messages ?? new GPMessages(); }
        /// <summary>The messages and the tool's output values (GetOutput(0), ...).</summary>
        public GeoProcessorResult(IGPMessages messages, params object[] outputs) : this(messages) { this.outputs = outputs; }
        public int MaxSeverity { get { return (int)messages.MaxSeverity; } }
        public int MessageCount { get { return messages.Count; } }
        public object GetOutput(int index) { return outputs != null && index >= 0 && index < outputs.Length ? outputs[index] : null; }
        public string GetMessage(int index) { return messages.GetMessage(index)?.Description; }
        /// <summary>
        /// ReturnValue is always null in this stub, whereas the ArcObjects result gives the tool's
        /// return value.
        /// </summary>
        public object ReturnValue { get { return null; } }
        public IGPMessages GetResultMessages() { return messages; }
    }
}
