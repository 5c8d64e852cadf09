// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPMessage: keeps its type, text and error code.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPMessage : IGPMessage
    {
        public GPMessage() { }
        public GPMessage(esriGPMessageType type, int errorCode, string description) { Type = type; ErrorCode = errorCode; Description = description; }

        public esriGPMessageType Type { get; set; }
        public string Description { get; set; }
        public int ErrorCode { get; set; }
        public bool IsError() { return Type == esriGPMessageType.esriGPMessageTypeError; }
        public bool IsWarning() { return Type == esriGPMessageType.esriGPMessageTypeWarning; }
        public bool IsInformational() { return Type == esriGPMessageType.esriGPMessageTypeInformative; }
        public bool IsAbort() { return Type == esriGPMessageType.esriGPMessageTypeAbort; }
        /// <summary>
        /// ToString returns the description in this stub, while the library's message class does
        /// not return the message text.
        /// </summary>
        public override string ToString() { return Description; }
    }
}
