// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPRasterLayerType: the raster layer data type.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPRasterLayerType : ESRI.ArcGIS.Geodatabase.IGPDataType
    {
        public virtual string Name { get { return "GPRasterLayerType"; } }
        public virtual string DisplayName { get { return "Raster Layer"; } }
        /// <summary>A value of this type holding the text.</summary>
        public virtual IGPValue CreateValue(string text) { IGPValue v = new GPRasterLayer(); v.SetAsText(text); return v; }
    }
}
