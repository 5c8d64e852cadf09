// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.IDocumentEvents_MapsChangedEventHandler.
namespace ESRI.ArcGIS.ArcMapUI
{
    public delegate void IDocumentEvents_MapsChangedEventHandler();
}
