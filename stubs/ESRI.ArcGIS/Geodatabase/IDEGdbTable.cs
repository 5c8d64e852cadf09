// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IDEGdbTable: a geodatabase table data element.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IDEGdbTable : IDETable
    {
    }
}
