// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.ITableControl: the grid of a table window.
namespace ESRI.ArcGIS.ArcMapUI
{
    public interface ITableControl
    {
        void RemoveAndReloadCache();
        void EditChanged();
        void Redraw();
    }
}
