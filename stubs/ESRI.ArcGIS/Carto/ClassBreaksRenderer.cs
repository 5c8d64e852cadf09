// Stand-in for the host's type ESRI.ArcGIS.Carto.ClassBreaksRenderer.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.ClassBreaksRenderer")]
    public class ClassBreaksRenderer : IClassBreaksRenderer, IFeatureRenderer, ILegendInfo, IClassBreaksUIProperties
    {
        // Keeps its field, breaks, symbols and labels; setting BreakCount resizes them, keeping what fits.
        private int count;
        /// <summary>
        /// The one legend group is made once and is not tied to the breaks, so its classes do not
        /// follow BreakCount, unlike the host's renderer, which keeps a legend class for each
        /// break.
        /// </summary>
        private readonly ILegendGroup[] groups = { new LegendGroup() };
        public string Field { get; set; } = "";
        public double MinimumBreak { get; set; }
        public int BreakCount
        {
            get { return count; }
            set
            {
                count = Math.Max(0, value);
                ISymbol[] s = Symbol; double[] b = Break; string[] l = Label;
                double[] lb = LowBreak;
                System.Array.Resize(ref s, count); System.Array.Resize(ref b, count); System.Array.Resize(ref l, count); System.Array.Resize(ref lb, count);
                Symbol = s; Break = b; Label = l; LowBreak = lb;
            }
        }
        public ISymbol[] Symbol { get; private set; } = new ISymbol[0];
        public double[] Break { get; private set; } = new double[0];
        public string[] Label { get; private set; } = new string[0];
        public ILegendGroup[] LegendGroup { get { return groups; } }
        public int LegendGroupCount { get { return groups.Length; } }
        public object LegendItem { get; set; }
        // IClassBreaksUIProperties
        public string ColorRamp { get; set; } = "";
        public ESRI.ArcGIS.esriSystem.UID Method { get; set; }
        public double[] LowBreak { get; private set; } = new double[0];
        public bool ShowClassGaps { get; set; }
    }
}
