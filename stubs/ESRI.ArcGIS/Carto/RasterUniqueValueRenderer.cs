// Stand-in for the host's type ESRI.ArcGIS.Carto.RasterUniqueValueRenderer: keeps its values (nothing is drawn).
using System.Collections.Generic;

namespace ESRI.ArcGIS.Carto
{
    [System.Runtime.InteropServices.ProgId("esriCarto.RasterUniqueValueRenderer")]
    public class RasterUniqueValueRenderer : IRasterUniqueValueRenderer, IRasterRenderer
    {
        public readonly Dictionary<int, object> Values = new Dictionary<int, object>();
        public string ColorScheme { get; set; }
        public int HeadingCount { get; set; }
        public string Field { get; set; }
        /// <summary>
        /// AddValue ignores the heading, so equal class indexes in two headings overwrite one
        /// value.
        /// </summary>
        public void AddValue(int iHeading, int iClass, object Value) { Values[iClass] = Value; }
        public void Update() { }
        public ESRI.ArcGIS.Geodatabase.IRaster Raster { get; set; }
    }
}
