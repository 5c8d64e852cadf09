// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.EdgeFlagClass.
namespace ESRI.ArcGIS.NetworkAnalysis
{
    public class EdgeFlagClass : EdgeFlag { }
}
