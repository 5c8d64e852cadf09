// Stand-in for the host's ESRI.ArcGIS.Framework.ICommandItem: a command as placed in the application.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Framework
{
    public interface ICommandItem
    {
        string Caption { get; set; }
        string Category { get; }
        string Name { get; }
        UID ID { get; }
        object Command { get; }
        void Execute();
    }
}
