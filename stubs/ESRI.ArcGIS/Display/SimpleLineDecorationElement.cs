// Stand-in for the host's type ESRI.ArcGIS.Display.SimpleLineDecorationElement: keeps its marker and positions.
using System.Collections.Generic;

namespace ESRI.ArcGIS.Display
{
    public class SimpleLineDecorationElement : ISimpleLineDecorationElement
    {
        private readonly List<double> _positions = new List<double>();
        public bool Rotate { get; set; }
        public bool PositionAsRatio { get; set; }
        public IMarkerSymbol MarkerSymbol { get; set; }
        public void AddPosition(double position) { _positions.Add(position); }
        public int PositionCount { get { return _positions.Count; } }
    }
}
