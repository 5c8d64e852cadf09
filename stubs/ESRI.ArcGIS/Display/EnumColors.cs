// Stand-in for the host's type ESRI.ArcGIS.Display.EnumColors: the colours of a ramp in order.
using System.Collections.Generic;

namespace ESRI.ArcGIS.Display
{
    public class EnumColors : IEnumColors
    {
        private readonly List<IColor> colors;
        private int position;
        public EnumColors(IEnumerable<IColor> colors) { this.colors = new List<IColor>(colors); }
        public IColor Next() { return position < colors.Count ? colors[position++] : null; }
        public void Reset() { position = 0; }
    }
}
