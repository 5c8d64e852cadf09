// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IEnumGPEnvironment.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumGPEnvironment
    {
        object Next();
        void Reset();
    }
}
