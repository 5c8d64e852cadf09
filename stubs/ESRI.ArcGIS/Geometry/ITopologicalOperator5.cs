// Stand-in for the host's type ESRI.ArcGIS.Geometry.ITopologicalOperator5.
namespace ESRI.ArcGIS.Geometry
{
    public interface ITopologicalOperator5 : ITopologicalOperator4
    {
    }
}
