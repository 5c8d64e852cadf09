// Stand-in for the host's type ESRI.ArcGIS.Display.AlgorithmicColorRamp.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Display
{
    [System.Runtime.InteropServices.ProgId("esriDisplay.AlgorithmicColorRamp")]
    public class AlgorithmicColorRamp : IAlgorithmicColorRamp
    {
        // A ramp of Size colours running in even RGB steps from FromColor to ToColor.
        private IColor[] colors = new IColor[0];
        public IColor FromColor { get; set; }
        public IColor ToColor { get; set; }
        public int Size { get; set; }
        public esriColorRampAlgorithm Algorithm { get; set; }
        public string Name { get; set; } = "";
        public void CreateRamp(out bool ok)
        {
            ok = Size > 0 && FromColor != null && ToColor != null;
            if (!ok) { colors = new IColor[0]; return; }
            // Algorithm is ignored here: colours always run in straight RGB steps, whereas
            // ArcObjects interpolates in the HSV, CIE Lab or LabLch space that Algorithm selects.
            int a = FromColor.RGB, b = ToColor.RGB;
            colors = new IColor[Size];
            for (int i = 0; i < Size; i++)
            {
                double f = Size == 1 ? 0 : (double)i / (Size - 1);
                colors[i] = new RgbColor
                {
                    Red = (int)Math.Round((a & 255) + f * ((b & 255) - (a & 255))),
                    Green = (int)Math.Round(((a >> 8) & 255) + f * (((b >> 8) & 255) - ((a >> 8) & 255))),
                    Blue = (int)Math.Round(((a >> 16) & 255) + f * (((b >> 16) & 255) - ((a >> 16) & 255)))
                };
            }
        }
        public IColor this[int index] { get { return colors[index]; } }
        public IEnumColors Colors { get { return new EnumColors(colors); } }
    }
}
