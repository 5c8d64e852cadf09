// Stand-in for the host's ESRI.ArcGIS.Framework.IDockableWindowDef: a part's dockable window definition.
namespace ESRI.ArcGIS.Framework
{
    public interface IDockableWindowDef
    {
        string Caption { get; }
        int ChildHWND { get; }
        string Name { get; }
        void OnCreate(object hook);
        void OnDestroy();
        object UserData { get; }
    }
}
