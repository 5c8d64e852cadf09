// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriWeightFilterType.
namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriWeightFilterType
    {
        esriWFRange = 0,
        esriWFBitGate = 1
    }
}
