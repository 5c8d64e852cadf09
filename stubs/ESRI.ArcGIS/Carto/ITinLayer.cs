// Stand-in for the host's type ESRI.ArcGIS.Carto.ITinLayer.
using System;

namespace ESRI.ArcGIS.Carto
{
    public interface ITinLayer : ILayer
    {
        /// <summary>The layer's TIN dataset.</summary>
        object Dataset { get; set; }
    }
}
