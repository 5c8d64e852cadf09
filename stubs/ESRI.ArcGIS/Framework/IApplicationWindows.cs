// Stand-in for the host's ESRI.ArcGIS.Framework.IApplicationWindows: the application's open data windows.
namespace ESRI.ArcGIS.Framework
{
    public interface IApplicationWindows
    {
        ESRI.ArcGIS.esriSystem.ISet DataWindows { get; }
    }
}
