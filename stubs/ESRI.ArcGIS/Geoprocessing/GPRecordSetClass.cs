// Stand-in for the host's GPRecordSetClass: keeps its record set; its text is the path of a feature class or table.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPRecordSetClass : GPString, IGPRecordSet
    {
        public IRecordSet RecordSet { get; set; }
    }
}
