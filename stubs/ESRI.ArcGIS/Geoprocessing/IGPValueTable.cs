// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPValueTable: a table of values (rows of columns of the types added).
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPValueTable : IGPValue
    {
        void AddDataType(IGPDataType dataType);
        int RecordCount { get; }
        IGPValue GetValue(int record, int column);
        void SetValue(int record, int column, IGPValue value);
        ESRI.ArcGIS.esriSystem.IArray GetRecord(int record);
        void AddRecord(ESRI.ArcGIS.esriSystem.IArray record);
    }
}
