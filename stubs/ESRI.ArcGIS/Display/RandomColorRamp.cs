// Stand-in for the host's type ESRI.ArcGIS.Display.RandomColorRamp: Size colours picked at random.
using System;

namespace ESRI.ArcGIS.Display
{
    [System.Runtime.InteropServices.ProgId("esriDisplay.RandomColorRamp")]
    public class RandomColorRamp : IColorRamp
    {
        private IColor[] colors = new IColor[0];
        public int Size { get; set; }
        public string Name { get; set; } = "";
        public void CreateRamp(out bool ok)
        {
            ok = Size > 0;
            // Seeded by Size, unlike ArcObjects' Seed property; there are no hue, saturation or
            // value limits.
            var rnd = new Random(Size);
            colors = new IColor[ok ? Size : 0];
            for (int i = 0; i < colors.Length; i++)
                colors[i] = new RgbColor { Red = rnd.Next(256), Green = rnd.Next(256), Blue = rnd.Next(256) };
        }
        public IColor this[int index] { get { return colors[index]; } }
        public IEnumColors Colors { get { return new EnumColors(colors); } }
    }
}
