// Stand-in for the host's type ESRI.ArcGIS.Editor.IEditEvents_Event: the editor's events.
namespace ESRI.ArcGIS.Editor
{
    public interface IEditEvents_Event
    {
        event IEditEvents_OnCreateFeatureEventHandler OnCreateFeature;
        event IEditEvents_OnCurrentLayerChangedEventHandler OnCurrentLayerChanged;
        event IEditEvents_OnSketchFinishedEventHandler OnSketchFinished;
    }
}
