// Stand-in for the host's ESRI.ArcGIS.Framework.IDockableWindow: a dockable window made from its definition.
namespace ESRI.ArcGIS.Framework
{
    public interface IDockableWindow
    {
        string Caption { get; set; }
        string Name { get; }
        object UserData { get; }
        bool IsVisible();
        void Show(bool show);
        void Dock(esriDockFlags dockFlags);
    }
}
