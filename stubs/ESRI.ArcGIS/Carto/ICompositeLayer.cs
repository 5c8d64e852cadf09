// Stand-in for the host's type ESRI.ArcGIS.Carto.ICompositeLayer.
using System;

namespace ESRI.ArcGIS.Carto
{
    public interface ICompositeLayer
    {
        int Count { get; }
        ILayer Layer(int index);
    }
}
