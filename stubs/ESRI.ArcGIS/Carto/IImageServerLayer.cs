// Stand-in for the host's type ESRI.ArcGIS.Carto.IImageServerLayer.
using System;

namespace ESRI.ArcGIS.Carto
{
    public interface IImageServerLayer
    {
        object Renderer { get; set; }
    }
}
