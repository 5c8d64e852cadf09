// The start program's IItemDef: receives one item of a toolbar or menu definition.
using ESRI.ArcGIS.SystemUI;

namespace Host
{
    public class ItemDef : IItemDef
    {
        public string ID { get; set; }
        public bool Group { get; set; }
        public int SubType { get; set; }
    }
}
