// Stand-in for the host's type ESRI.ArcGIS.Carto.ILabelEngineLayerProperties.
using System;

namespace ESRI.ArcGIS.Carto
{
    public interface ILabelEngineLayerProperties
    {
        string Expression { get; set; }
        object Symbol { get; set; }
    }
}
