// Stand-in for the host's type ESRI.ArcGIS.Carto.ITableHistogram.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    public interface ITableHistogram
    {
        ITable Table { get; set; }
        string Field { get; set; }
    }
}
