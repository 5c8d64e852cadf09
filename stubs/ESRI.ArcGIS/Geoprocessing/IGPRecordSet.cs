// Stand-in for the host's IGPRecordSet: a value holding a record set.
namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPRecordSet : ESRI.ArcGIS.Geodatabase.IGPValue
    {
        ESRI.ArcGIS.Geodatabase.IRecordSet RecordSet { get; set; }
    }
}
