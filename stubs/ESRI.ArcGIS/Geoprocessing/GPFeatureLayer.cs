// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPFeatureLayer: a feature layer value: its catalog path as text.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFeatureLayer : IGPFeatureLayer, IDEGeoDataset, ESRI.ArcGIS.esriSystem.IClone
    {
        protected string _text;
        public virtual IGPDataType DataType { get { return new GPFeatureLayerType(); } }
        public bool IsEmpty() { return string.IsNullOrEmpty(_text); }
        public void Empty() { _text = null; }
        public virtual string GetAsText() { return _text ?? ""; }
        public virtual IGPMessage SetAsText(string text) { _text = text; return new GPMessage(); }
        // As a data element: the feature class its text names (a layer of the map or a catalog path).
        public string Name { get { return System.IO.Path.GetFileNameWithoutExtension(GetAsText()); } set { } }
        public string CatalogPath { get { return GetAsText(); } set { SetAsText(value); } }
        public string GetPath() { return GetAsText(); }
        private ESRI.ArcGIS.Geometry.ISpatialReference _sr;
        private ESRI.ArcGIS.Geometry.IEnvelope _extent;
        private IGeoDataset Dataset()
        {
            var u = new GPUtilities();
            var layer = u.FindMapLayer(GetAsText()) as ESRI.ArcGIS.Carto.IFeatureLayer;
            try { return (IGeoDataset)(layer != null ? layer.FeatureClass : u.OpenFeatureClassFromString(GetAsText())); } catch { return null; }
        }
        public ESRI.ArcGIS.Geometry.ISpatialReference SpatialReference { get { return _sr ?? Dataset()?.SpatialReference; } set { _sr = value; } }
        public ESRI.ArcGIS.Geometry.IEnvelope Extent { get { return _extent ?? Dataset()?.Extent; } set { _extent = value; } }
        // IClone: a value of the same kind with the same text.
        public ESRI.ArcGIS.esriSystem.IClone Clone() { var c = (GPFeatureLayer)System.Activator.CreateInstance(GetType()); c.SetAsText(GetAsText()); return c; }
        public void Assign(ESRI.ArcGIS.esriSystem.IClone src) { SetAsText(((IGPValue)src).GetAsText()); }
        public bool IsEqual(ESRI.ArcGIS.esriSystem.IClone other) { return other is GPFeatureLayer g && g.GetType() == GetType() && g.GetAsText() == GetAsText(); }
        public bool IsIdentical(ESRI.ArcGIS.esriSystem.IClone other) { return ReferenceEquals(this, other); }
    }
}
