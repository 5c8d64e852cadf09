// Stand-in for the host's type ESRI.ArcGIS.esriSystem.esriNumericAlignmentEnum.
namespace ESRI.ArcGIS.esriSystem
{
    public enum esriNumericAlignmentEnum
    {
        esriAlignRight = 0,
        esriAlignLeft = 1
    }
}
