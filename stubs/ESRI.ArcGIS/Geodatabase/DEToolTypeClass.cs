// Stand-in for the host's DEToolTypeClass: the geoprocessing tool data type (values are tool paths).
namespace ESRI.ArcGIS.Geodatabase
{
    public class DEToolTypeClass : IGPDataType
    {
        public string Name { get { return "DEToolType"; } }
        public string DisplayName { get { return "Tool"; } }
        public IGPValue CreateValue(string text) { var v = new ESRI.ArcGIS.Geoprocessing.GPString(); v.SetAsText(text); return v; }
    }
}
