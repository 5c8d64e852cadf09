// Stand-in for the host's type ESRI.ArcGIS.Carto.IUniqueValueRenderer.
using System;

namespace ESRI.ArcGIS.Carto
{
    public interface IUniqueValueRenderer
    {
        int FieldCount { get; set; }
        string Field(int index);
    }
}
