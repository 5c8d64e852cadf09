// Stand-in for the host's type ESRI.ArcGIS.Display.IAlgorithmicColorRamp.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Display
{
    public interface IAlgorithmicColorRamp : IColorRamp
    {
        IColor FromColor { get; set; }
        IColor ToColor { get; set; }
        int Size { get; set; }
        esriColorRampAlgorithm Algorithm { get; set; }
        string Name { get; set; }
        void CreateRamp(out bool ok);
        [System.Runtime.CompilerServices.IndexerName("Color")]
        IColor this[int index] { get; }
    }
}
