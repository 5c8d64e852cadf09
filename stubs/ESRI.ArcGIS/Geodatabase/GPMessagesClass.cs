// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.GPMessagesClass: the class name of GPMessages.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPMessagesClass : GPMessages
    {
    }
}
