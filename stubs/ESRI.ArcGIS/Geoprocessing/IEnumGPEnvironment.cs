// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IEnumGPEnvironment.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IEnumGPEnvironment
    {
        object Next();
        void Reset();
    }
}
