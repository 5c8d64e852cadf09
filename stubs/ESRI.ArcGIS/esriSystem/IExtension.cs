// Stand-in for the host's ESRI.ArcGIS.esriSystem.IExtension: an extension the application (or the editor) starts.
namespace ESRI.ArcGIS.esriSystem
{
    public interface IExtension
    {
        string Name { get; }
        void Shutdown();
        void Startup(ref object initializationData);
    }
}
