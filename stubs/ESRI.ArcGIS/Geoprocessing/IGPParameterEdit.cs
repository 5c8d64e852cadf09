// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.IGPParameterEdit: a geoprocessing function's parameter, write side.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public interface IGPParameterEdit
    {
        string Name { get; set; }
        string DisplayName { get; set; }
        IGPValue Value { get; set; }
        IGPDataType DataType { get; set; }
        IGPDomain Domain { get; set; }
        esriGPParameterDirection Direction { get; set; }
        esriGPParameterType ParameterType { get; set; }
        bool Enabled { get; set; }
        bool Altered { get; set; }
        bool HasBeenValidated { get; set; }
    }
}
