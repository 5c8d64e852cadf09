// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper2: runs a toolbox tool with its dialog, modal.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPToolCommandHelper2 : IGPToolCommandHelper
    {
        void InvokeModal(int hWnd, ESRI.ArcGIS.esriSystem.IArray parameters, ref bool result, object messages);
    }
}
