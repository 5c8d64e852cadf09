// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IDETable: a table data element.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDETable : IDataElement
    {
        IFields Fields { get; set; }
    }
}
