// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DEWorkspace: a workspace data element, as a value its catalog path.
namespace ESRI.ArcGIS.Geodatabase
{
    public class DEWorkspace : ESRI.ArcGIS.Geoprocessing.GPString
    {
        public override IGPDataType DataType { get { return new DEWorkspaceType(); } }
    }
}
