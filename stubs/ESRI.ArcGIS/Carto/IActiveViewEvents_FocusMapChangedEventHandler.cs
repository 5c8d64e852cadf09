// Stand-in for the host's ESRI.ArcGIS.Carto.IActiveViewEvents_FocusMapChangedEventHandler.
namespace ESRI.ArcGIS.Carto
{
    public delegate void IActiveViewEvents_FocusMapChangedEventHandler();
}
