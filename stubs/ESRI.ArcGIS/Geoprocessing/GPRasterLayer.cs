// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPRasterLayer: a raster layer value (its text is the raster's catalog path).
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPRasterLayer : GPString, IGPRasterLayer, IDEGeoDataset
    {
        public override ESRI.ArcGIS.Geodatabase.IGPDataType DataType { get { return new GPRasterLayerType(); } }
        // As a data element: the raster its text names (a layer of the map or a catalog path).
        public string Name { get { return System.IO.Path.GetFileNameWithoutExtension(GetAsText().Replace('\\', '/')); } set { } }
        public string CatalogPath { get { return GetAsText(); } set { SetAsText(value); } }
        public string GetPath() { return GetAsText(); }
        private ESRI.ArcGIS.Geometry.ISpatialReference _sr;
        private ESRI.ArcGIS.Geometry.IEnvelope _extent;
        private IGeoDataset Dataset()
        {
            var u = new GPUtilities();
            var layer = u.FindMapLayer(GetAsText()) as IGeoDataset;
            try { return layer ?? (IGeoDataset)u.OpenRasterDatasetFromString(GetAsText()); } catch { return null; }
        }
        public ESRI.ArcGIS.Geometry.ISpatialReference SpatialReference { get { return _sr ?? Dataset()?.SpatialReference; } set { _sr = value; } }
        public ESRI.ArcGIS.Geometry.IEnvelope Extent { get { return _extent ?? Dataset()?.Extent; } set { _extent = value; } }
    }
}
