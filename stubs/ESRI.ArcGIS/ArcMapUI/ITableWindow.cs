// Stand-in for the host's ESRI.ArcGIS.ArcMapUI.ITableWindow: a table window.
namespace ESRI.ArcGIS.ArcMapUI
{
    public interface ITableWindow : IDataWindow
    {
        ESRI.ArcGIS.Geodatabase.ITable Table { get; set; }
        ITableControl TableControl { get; }
    }
}
