// Stand-in for the host's IGPCompositeDataType: a data type whose values may be of any of the types added.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPCompositeDataType : IGPDataType
    {
        void AddDataType(IGPDataType dataType);
    }
}
