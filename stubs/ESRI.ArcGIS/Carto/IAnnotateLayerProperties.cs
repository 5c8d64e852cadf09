// Stand-in for the host's type ESRI.ArcGIS.Carto.IAnnotateLayerProperties.
using System;

namespace ESRI.ArcGIS.Carto
{
    public interface IAnnotateLayerProperties
    {
        string Class { get; set; }
        string WhereClause { get; set; }
    }
}
