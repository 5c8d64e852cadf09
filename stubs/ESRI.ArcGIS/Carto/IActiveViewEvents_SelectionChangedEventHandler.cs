// Stand-in for the host's ESRI.ArcGIS.Carto.IActiveViewEvents_SelectionChangedEventHandler.
namespace ESRI.ArcGIS.Carto
{
    public delegate void IActiveViewEvents_SelectionChangedEventHandler();
}
