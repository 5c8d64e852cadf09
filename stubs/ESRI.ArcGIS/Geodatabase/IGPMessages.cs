// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPMessages: the messages of a validation or a run; as a message it is the worst of them.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPMessages : IGPMessage
    {
        int Count { get; }
        IGPMessage GetMessage(int index);
        esriGPMessageSeverity MaxSeverity { get; }
        void Add(IGPMessage message);
        void AddMessages(IGPMessages messages);
        void AddMessage(string message);
        void AddWarning(string message);
        void AddError(int errorCode, string message);
        void AddAbort(string message);
        void Clear();
        void Remove(int index);
        void Replace(int index, IGPMessage message);
        void ReplaceMessage(int index, string message);
        void ReplaceWarning(int index, string message);
        void ReplaceError(int index, int errorCode, string message);
        void ReplaceAbort(int index, string message);
    }
}
