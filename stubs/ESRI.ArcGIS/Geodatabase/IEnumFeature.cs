// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumFeature.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumFeature
    {
        IFeature Next();
        void Reset();
    }
}
