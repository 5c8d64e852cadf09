// Stand-in for the host's type ESRI.ArcGIS.ArcMapUI.ITableWindow2: a table window of a stand-alone table.
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;

namespace ESRI.ArcGIS.ArcMapUI
{
    public interface ITableWindow2 : ITableWindow
    {
        IStandaloneTable StandaloneTable { get; set; }
        bool ShowSelected { get; set; }
        IApplication Application { get; set; }
        bool IsVisible();
        ITableWindow2 FindViaStandaloneTable(IStandaloneTable pStandaloneTable);
    }
}
