// Stand-in for the host's ESRI.ArcGIS.Framework.IDocument.
namespace ESRI.ArcGIS.Framework
{
    public interface IDocument
    {
        string Title { get; set; }
        IApplication Parent { get; }
        ICommandBars CommandBars { get; }
    }
}
