// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPMessages: a list of geoprocessing messages.
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    [ProgId("esriGeodatabase.GPMessages")]
    public class GPMessages : IGPMessages
    {
        private readonly List<IGPMessage> items = new List<IGPMessage>();

        public int Count { get { return items.Count; } }
        public IGPMessage GetMessage(int index) { return items[index]; }

        public esriGPMessageSeverity MaxSeverity
        {
            get
            {
                var max = esriGPMessageSeverity.esriGPMessageSeverityInformative;
                foreach (var m in items)
                {
                    if (m.IsError() || m.IsAbort()) return esriGPMessageSeverity.esriGPMessageSeverityError;
                    if (m.IsWarning()) max = esriGPMessageSeverity.esriGPMessageSeverityWarning;
                }
                return max;
            }
        }

        public void Add(IGPMessage message) { items.Add(message); }
        public void AddMessages(IGPMessages messages) { for (int i = 0; messages != null && i < messages.Count; i++) items.Add(messages.GetMessage(i)); }
        public void AddMessage(string message) { items.Add(new GPMessage(esriGPMessageType.esriGPMessageTypeInformative, 0, message)); }
        public void AddWarning(string message) { items.Add(new GPMessage(esriGPMessageType.esriGPMessageTypeWarning, 0, message)); }
        public void AddError(int errorCode, string message) { items.Add(new GPMessage(esriGPMessageType.esriGPMessageTypeError, errorCode, message)); }
        public void AddAbort(string message) { items.Add(new GPMessage(esriGPMessageType.esriGPMessageTypeAbort, 0, message)); }
        public void Clear() { items.Clear(); }
        public void Remove(int index) { items.RemoveAt(index); }

        /// <summary>Puts a message at an index (a validation keeps one message a parameter); the list grows as needed.</summary>
        public void Replace(int index, IGPMessage message)
        {
            while (items.Count <= index) items.Add(new GPMessage());
            items[index] = message;
        }
        public void ReplaceMessage(int index, string message) { Replace(index, new GPMessage(esriGPMessageType.esriGPMessageTypeInformative, 0, message)); }
        public void ReplaceWarning(int index, string message) { Replace(index, new GPMessage(esriGPMessageType.esriGPMessageTypeWarning, 0, message)); }
        public void ReplaceError(int index, int errorCode, string message) { Replace(index, new GPMessage(esriGPMessageType.esriGPMessageTypeError, errorCode, message)); }
        public void ReplaceAbort(int index, string message) { Replace(index, new GPMessage(esriGPMessageType.esriGPMessageTypeAbort, 0, message)); }

        // As one message: the worst of the list
        private IGPMessage Worst
        {
            get
            {
                IGPMessage w = null;
                foreach (var m in items)
                {
                    if (m.IsError() || m.IsAbort()) return m;
                    if (m.IsWarning() && w == null) w = m;
                }
                return w;
            }
        }
        public esriGPMessageType Type
        {
            get { var w = Worst; return w == null ? esriGPMessageType.esriGPMessageTypeInformative : w.Type; }
            set { }
        }
        public string Description { get { var w = Worst; return w == null ? "" : w.Description; } set { } }
        public int ErrorCode { get { var w = Worst; return w == null ? 0 : w.ErrorCode; } set { } }
        public bool IsError() { return MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError; }
        public bool IsWarning() { return MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityWarning; }
        public bool IsInformational() { return MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityInformative; }
        public bool IsAbort() { foreach (var m in items) if (m.IsAbort()) return true; return false; }
    }
}
