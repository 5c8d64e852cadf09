// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.Pnt.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A pair of numbers: a pixel position, a block size or a cell size.</summary>
    [ProgId("esriGeodatabase.Pnt")]
    public class Pnt : IPnt
    {
        public double X { get; set; }
        public double Y { get; set; }
        public void SetCoords(double dX, double dY) { X = dX; Y = dY; }
    }
}
