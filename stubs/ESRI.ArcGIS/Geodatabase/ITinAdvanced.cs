// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ITinAdvanced.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface ITinAdvanced
    {
        void Init(string path);
    }
}
