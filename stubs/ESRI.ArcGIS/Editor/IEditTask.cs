// Stand-in for the host's type ESRI.ArcGIS.Editor.IEditTask.
namespace ESRI.ArcGIS.Editor
{
    public interface IEditTask
    {
        string Name { get; }
    }
}
