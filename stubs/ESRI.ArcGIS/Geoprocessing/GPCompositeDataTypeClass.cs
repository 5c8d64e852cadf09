// Stand-in for the host's GPCompositeDataTypeClass: the composite data type (COM class name).
namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPCompositeDataTypeClass : GPCompositeDataType
    {
    }
}
