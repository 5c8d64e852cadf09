// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.IDocumentEvents_CloseDocumentEventHandler.
namespace ESRI.ArcGIS.ArcMapUI
{
    public delegate void IDocumentEvents_CloseDocumentEventHandler();
}
