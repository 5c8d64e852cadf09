// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.EdgeFlag: a flag on a network element, kept as set.
namespace ESRI.ArcGIS.NetworkAnalysis
{
    public class EdgeFlag : IEdgeFlag
    {
        public int UserClassID { get; set; }
        public int UserID { get; set; }
        public int UserSubID { get; set; }
        public string Label { get; set; }
    }
}
