// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPValueTableTypeClass: the value table data type (COM class name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPValueTableTypeClass : GPValueTableType
    {
    }
}
