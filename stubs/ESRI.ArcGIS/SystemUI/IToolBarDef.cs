// Stand-in for the host's ESRI.ArcGIS.SystemUI.IToolBarDef.
namespace ESRI.ArcGIS.SystemUI
{
    public interface IToolBarDef
    {
        string Caption { get; }
        void GetItemInfo(int pos, IItemDef itemDef);
        int ItemCount { get; }
        string Name { get; }
    }
}
