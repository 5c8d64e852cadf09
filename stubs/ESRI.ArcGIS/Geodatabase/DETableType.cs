// Stand-in for the host's ESRI.ArcGIS.Geodatabase.DETableType: the table data type (its values are catalog paths).
namespace ESRI.ArcGIS.Geodatabase
{
    public class DETableType : IGPDataType
    {
        public virtual string Name { get { return "DETableType"; } }
        public virtual string DisplayName { get { return "Table"; } }
        public virtual IGPValue CreateValue(string text) { IGPValue v = new ESRI.ArcGIS.Geoprocessing.GPString(); v.SetAsText(text); return v; }
    }
}
