// Stand-in for the host's ESRI.ArcGIS.esriSystem.ISelection: a selection (its callers only hold and release it).
namespace ESRI.ArcGIS.esriSystem
{
    public interface ISelection
    {
    }
}
