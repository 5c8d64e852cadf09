// Stand-in for the host's ESRI.ArcGIS.Carto.RasterIdentifyObj: a raster cell a layer identified (its value as MapTip).
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    [ProgId("esriCarto.RasterIdentifyObj")]
    public class RasterIdentifyObj : IRasterIdentifyObj
    {
        public RasterIdentifyObj() { }
        public RasterIdentifyObj(string mapTip, IPoint location) { MapTip = mapTip; Location = location; }
        public string MapTip { get; set; }
        public IPoint Location { get; set; }
    }
}
