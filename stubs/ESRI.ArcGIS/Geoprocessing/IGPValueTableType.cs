// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPValueTableType: the data type of a value table (its columns).
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPValueTableType : IGPDataType
    {
        void AddDataType(IGPDataType dataType, string name, int width, IGPDomain domain = null);
    }
}
