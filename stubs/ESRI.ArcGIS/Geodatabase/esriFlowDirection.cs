// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriFlowDirection.
namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriFlowDirection
    {
        esriFDNotInitialized = 0,
        esriFDWithFlow = 1,
        esriFDAgainstFlow = 2,
        esriFDIndeterminate = 3,
        esriFDWithDigitized = 4,
        esriFDAgainstDigitized = 5
    }
}
