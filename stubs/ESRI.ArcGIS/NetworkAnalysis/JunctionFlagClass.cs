// Stand-in for the host's type ESRI.ArcGIS.NetworkAnalysis.JunctionFlagClass.
namespace ESRI.ArcGIS.NetworkAnalysis
{
    public class JunctionFlagClass : JunctionFlag { }
}
