// Stand-in for the host's ESRI.ArcGIS.SystemUI.IMenuDef.
namespace ESRI.ArcGIS.SystemUI
{
    public interface IMenuDef
    {
        string Caption { get; }
        void GetItemInfo(int pos, IItemDef itemDef);
        int ItemCount { get; }
        string Name { get; }
    }
}
