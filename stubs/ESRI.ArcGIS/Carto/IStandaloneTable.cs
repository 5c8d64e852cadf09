// Stand-in for the host's type ESRI.ArcGIS.Carto.IStandaloneTable.
using System;

namespace ESRI.ArcGIS.Carto
{
    public interface IStandaloneTable
    {
        string Name { get; set; }
        bool Valid { get; }
        ESRI.ArcGIS.Geodatabase.ITable Table { get; set; }
    }
}
