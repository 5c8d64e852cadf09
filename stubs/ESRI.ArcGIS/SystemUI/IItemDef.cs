// Stand-in for the host's ESRI.ArcGIS.SystemUI.IItemDef: one item of a toolbar or menu definition.
namespace ESRI.ArcGIS.SystemUI
{
    public interface IItemDef
    {
        /// <summary>ProgID, CLSID ("{guid}") or full type name of the command or menu.</summary>
        string ID { get; set; }
        bool Group { get; set; }
        int SubType { get; set; }
    }
}
