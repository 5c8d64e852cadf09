// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.IDocumentEvents_OpenDocumentEventHandler.
namespace ESRI.ArcGIS.ArcMapUI
{
    public delegate void IDocumentEvents_OpenDocumentEventHandler();
}
