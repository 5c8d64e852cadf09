// Stand-in for the host's type ESRI.ArcGIS.Display.RgbColor.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Catalog;

namespace ESRI.ArcGIS.Display
{
    [System.Runtime.InteropServices.ProgId("esriDisplay.RgbColor")]
    [System.Runtime.InteropServices.Guid("7EE9C496-D123-11D0-8383-080009B996CC")]
    public class RgbColor : IRgbColor
    {
        // A colour kept as its red, green and blue parts; RGB packs them as red + green*256 + blue*65536.
        public int Red { get; set; }
        public int Green { get; set; }
        public int Blue { get; set; }
        public bool UseWindowsDithering { get; set; } = true;
        public int RGB { get { return (Red & 255) | ((Green & 255) << 8) | ((Blue & 255) << 16); } set { Red = value & 255; Green = (value >> 8) & 255; Blue = (value >> 16) & 255; } }
        public bool NullColor { get; set; }
        public byte Transparency { get; set; } = 255;
    }
}
