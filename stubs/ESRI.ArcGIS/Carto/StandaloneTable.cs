// Stand-in for the host's ESRI.ArcGIS.Carto.StandaloneTable: a table in the map, keeping its name and table.
namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.StandaloneTable")]
    public class StandaloneTable : IStandaloneTable
    {
        private string _name;
        public ESRI.ArcGIS.Geodatabase.ITable Table { get; set; }
        public string Name { get { return _name ?? ((Table as ESRI.ArcGIS.Geodatabase.IDataset)?.Name); } set { _name = value; } }
        public bool Valid { get { return Table != null; } }
    }
}
