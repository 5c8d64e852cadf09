// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPMessage: one geoprocessing message.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPMessage
    {
        esriGPMessageType Type { get; set; }
        string Description { get; set; }
        int ErrorCode { get; set; }
        bool IsError();
        bool IsWarning();
        bool IsInformational();
        bool IsAbort();
    }
}
