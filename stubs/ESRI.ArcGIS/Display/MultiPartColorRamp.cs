// Stand-in for the host's type ESRI.ArcGIS.Display.MultiPartColorRamp: Size colours spread over its ramps in
// turn (each part rebuilt with its share of the colours).
using System.Collections.Generic;

namespace ESRI.ArcGIS.Display
{
    [System.Runtime.InteropServices.ProgId("esriDisplay.MultiPartColorRamp")]
    public class MultiPartColorRamp : IMultiPartColorRamp
    {
        /// <summary>The parts, so that callers write Ramp(i) = part.</summary>
        public class RampList
        {
            internal readonly List<IColorRamp> items = new List<IColorRamp>();
            public IColorRamp this[int index]
            {
                get { return items[index]; }
                set { while (items.Count <= index) items.Add(null); items[index] = value; }
            }
        }

        private IColor[] colors = new IColor[0];
        public RampList Ramp { get; } = new RampList();
        public int Size { get; set; }
        public string Name { get; set; } = "";
        public int NumberOfRamps { get { return Ramp.items.Count; } }
        public void CreateRamp(out bool ok)
        {
            var ramps = Ramp.items;
            ok = Size > 0 && ramps.Count > 0 && !ramps.Contains(null);
            var list = new List<IColor>();
            for (int r = 0; ok && r < ramps.Count; r++)
            {
                int n = Size / ramps.Count + (r < Size % ramps.Count ? 1 : 0);
                if (n == 0) continue;
                ramps[r].Size = n;
                ramps[r].CreateRamp(out ok);
                for (int i = 0; ok && i < n; i++) list.Add(ramps[r][i]);
            }
            colors = ok ? list.ToArray() : new IColor[0];
        }
        public IColor this[int index] { get { return colors[index]; } }
        public IEnumColors Colors { get { return new EnumColors(colors); } }
    }
}
