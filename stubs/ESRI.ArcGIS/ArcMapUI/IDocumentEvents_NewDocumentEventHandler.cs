// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.IDocumentEvents_NewDocumentEventHandler.
namespace ESRI.ArcGIS.ArcMapUI
{
    public delegate void IDocumentEvents_NewDocumentEventHandler();
}
