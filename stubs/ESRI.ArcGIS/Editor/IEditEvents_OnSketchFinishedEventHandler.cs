// Stand-in for the host's type ESRI.ArcGIS.Editor.IEditEvents_OnSketchFinishedEventHandler.
namespace ESRI.ArcGIS.Editor
{
    public delegate void IEditEvents_OnSketchFinishedEventHandler();
}
