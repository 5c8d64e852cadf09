// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPDoubleTypeClass: the double data type.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPDoubleTypeClass : IGPDataType
    {
    }
}
