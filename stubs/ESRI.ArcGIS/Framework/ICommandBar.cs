// Stand-in for the host's ESRI.ArcGIS.Framework.ICommandBar: a toolbar or menu of command items.
namespace ESRI.ArcGIS.Framework
{
    public interface ICommandBar
    {
        ICommandItem Add(ESRI.ArcGIS.esriSystem.UID Uid, object index = null);
        ICommandItem Popup(int X = 0, int Y = 0);
        ICommandItem Find(object identifier, bool noRecurse = false);
    }
}
