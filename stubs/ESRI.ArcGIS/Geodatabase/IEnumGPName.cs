// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IEnumGPName.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumGPName
    {
        IGPName Next();
        void Reset();
    }
}
