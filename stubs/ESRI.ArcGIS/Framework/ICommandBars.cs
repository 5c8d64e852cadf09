// Stand-in for the host's ESRI.ArcGIS.Framework.ICommandBars: finds the registered commands.
namespace ESRI.ArcGIS.Framework
{
    public interface ICommandBars
    {
        ICommandItem Find(object identifier, bool noRecurse, bool noCreate);
        ICommandBar Create(string Name, ESRI.ArcGIS.SystemUI.esriCmdBarType barType);
    }
}
