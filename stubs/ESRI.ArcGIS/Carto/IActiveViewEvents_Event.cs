// Stand-in for the host's ESRI.ArcGIS.Carto.IActiveViewEvents_Event: an active view's (map's, page layout's) events.
namespace ESRI.ArcGIS.Carto
{
    public interface IActiveViewEvents_Event
    {
        event IActiveViewEvents_SelectionChangedEventHandler SelectionChanged;
        event IActiveViewEvents_FocusMapChangedEventHandler FocusMapChanged;
    }
}
