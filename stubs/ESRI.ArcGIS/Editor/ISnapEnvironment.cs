// Stand-in for the host's type ESRI.ArcGIS.Editor.ISnapEnvironment: the editor's snapping.
namespace ESRI.ArcGIS.Editor
{
    public interface ISnapEnvironment
    {
        /// <summary>Moves the point onto a snap target; true when it snapped.</summary>
        bool SnapPoint(ESRI.ArcGIS.Geometry.IPoint point);
    }
}
