// Stand-in for the host's layer enumerator (IEnumLayer) that IMap.Layers hands out.
using System.Collections.Generic;

namespace ESRI.ArcGIS.Carto
{
    public class EnumLayer : IEnumLayer
    {
        private readonly List<ILayer> layers;
        private int pos;

        public EnumLayer(IEnumerable<ILayer> layers) { this.layers = new List<ILayer>(layers); }

        public ILayer Next() { return pos < layers.Count ? layers[pos++] : null; }
        public void Reset() { pos = 0; }
    }
}
