// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IDataElement: a data element: a dataset described by its catalog path.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDataElement
    {
        string Name { get; set; }
        string CatalogPath { get; set; }
        string GetPath();
    }
}
