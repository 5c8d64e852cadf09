// Stand-in for the host's type ESRI.ArcGIS.Geoprocessing.IToolboxWorkspace: a workspace holding toolboxes.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IToolboxWorkspace
    {
        /// <summary>The toolboxes of the workspace, read with Reset and Next.</summary>
        object Toolboxes { get; }
    }
}
