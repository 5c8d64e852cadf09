// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event: the map document's events.
namespace ESRI.ArcGIS.ArcMapUI
{
    /// <summary>
    /// This lacks ArcMap's BeforeCloseDocument and OnContextMenu events.
    /// </summary>
    public interface IDocumentEvents_Event
    {
        event IDocumentEvents_NewDocumentEventHandler NewDocument;
        event IDocumentEvents_OpenDocumentEventHandler OpenDocument;
        event IDocumentEvents_CloseDocumentEventHandler CloseDocument;
        event IDocumentEvents_ActiveViewChangedEventHandler ActiveViewChanged;
        event IDocumentEvents_MapsChangedEventHandler MapsChanged;
    }
}
