// Stand-in for the host's type ESRI.ArcGIS.Editor.IEditEvents_OnCurrentLayerChangedEventHandler.
namespace ESRI.ArcGIS.Editor
{
    public delegate void IEditEvents_OnCurrentLayerChangedEventHandler();
}
