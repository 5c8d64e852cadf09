// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IEnumGPTool (named by 015's GPInterfaces.cs).
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IEnumGPTool
    {
        IGPTool Next();
        void Reset();
    }
}
