// Stand-in for the host's ESRI.ArcGIS.Framework.ITemplates: the application's template list; the last entry is the open document's path.
namespace ESRI.ArcGIS.Framework
{
    public interface ITemplates
    {
        int Count { get; }
        string Item(int index);
    }
}
