// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.IDocumentEvents_ActiveViewChangedEventHandler.
namespace ESRI.ArcGIS.ArcMapUI
{
    public delegate void IDocumentEvents_ActiveViewChangedEventHandler();
}
