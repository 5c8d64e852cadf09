// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPParameter: a geoprocessing function's parameter, read side.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPParameter
    {
        string Name { get; }
        string DisplayName { get; }
        IGPValue Value { get; }
        IGPDataType DataType { get; }
        IGPDomain Domain { get; }
        esriGPParameterDirection Direction { get; }
        esriGPParameterType ParameterType { get; }
        bool Enabled { get; }
        bool Altered { get; }
        bool HasBeenValidated { get; }
    }
}
