// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ITinEdit.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface ITinEdit
    {
    }
}
