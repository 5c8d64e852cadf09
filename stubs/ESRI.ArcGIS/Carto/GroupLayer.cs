// Stand-in for the host's type ESRI.ArcGIS.Carto.GroupLayer: a named layer holding other layers (no drawing).
using System.Collections.Generic;

namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.GroupLayer")]
    public class GroupLayer : ILayer, IGroupLayer, ICompositeLayer
    {
        private readonly List<ILayer> layers = new List<ILayer>();
        public string Name { get; set; } = "";
        public bool Valid { get { return true; } }
        public bool Visible { get; set; } = true;
        public void Add(ILayer layer) { layers.Add(layer); }
        public int Count { get { return layers.Count; } }
        public ILayer Layer(int index) { return layers[index]; }
    }
}
