// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.NetWeight: a network weight definition.
namespace ESRI.ArcGIS.Geodatabase
{
    public class NetWeight : INetWeightEdit
    {
        public string WeightName { get; set; }
        public esriWeightFilterType WeightType { get; set; }
    }
}
